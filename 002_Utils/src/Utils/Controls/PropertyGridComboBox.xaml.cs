/*
 * Hosts a property grid inside a combo box drop-down and turns its contents into an IniFile
 * exposed as Result. On load, the grid part is found in the combo template and filled from
 * ItemList. Each time the popup opens, the grid's current list is saved as a snapshot. Closing
 * through OK publishes the edited INI and calls ValueChanged; any other close restores the
 * snapshot. Three brush properties set the combo's border, background and glyph resources when the
 * template is applied.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace Utils.Controls {
 public partial class PropertyGridComboBox : UserControl {

  #region Properties

  /// <summary>
  /// Source items for the grid, read once on Loaded and again on a popup opening whenever the grid
  /// is still empty.
  /// </summary>
  public static readonly DependencyProperty ItemListProperty = DependencyProperty.Register("ItemList", typeof(PropertyItemList), typeof(PropertyGridComboBox), new PropertyMetadata(null));
  public PropertyItemList ItemList
  {
   get { return (PropertyItemList)GetValue(ItemListProperty); }
   set { SetValue(ItemListProperty, value); }
  }

  /// <summary>
  /// Replaced on load, on every popup opening, and again when the popup closes through OK.
  /// </summary>
  public static readonly DependencyProperty ResultProperty = DependencyProperty.Register("Result", typeof(IniFile), typeof(PropertyGridComboBox), new PropertyMetadata(null));
  public IniFile Result
  {
   get { return (IniFile)GetValue(ResultProperty); }
   set { SetValue(ResultProperty, value); }
  }

  public static readonly DependencyProperty MakeTitleProperty = DependencyProperty.Register("MakeTitle", typeof(Func<IniFile, string>), typeof(PropertyGridComboBox), new PropertyMetadata(null));
  public Func<IniFile, string> MakeTitle
  {
   get { return (Func<IniFile, string>)GetValue(MakeTitleProperty); }
   set { SetValue(MakeTitleProperty, value); }
  }

  #endregion

  #region Template references

  /// <summary>
  /// Found by name in the combo template during Loaded; the popup handlers use it without a null
  /// check, so they assume Loaded has already run.
  /// </summary>
  private PropertyGrid Pg_pg;

  #endregion

  #region Constructor

  public PropertyGridComboBox () {
   InitializeComponent();
  }

  private void UserControl_Loaded (object sender, RoutedEventArgs e) {
   // Template parts can only be looked up once the template has been applied, which is why this is
   // done in Loaded rather than in the constructor.
   Pg_pg = PropertyGridCombo.Template.FindName("Pg_pg", PropertyGridCombo) as PropertyGrid;

   // The && stops here when ItemList is null, leaving the grid untouched and Result unchanged.
   if (ItemList != null && Pg_pg.FromList(ItemList)) {
    Result = Pg_pg.ToIni();
   }
  }

  #endregion

  #region Visual states state

  public static readonly DependencyProperty ComboBox_Static_BorderProperty = DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(PropertyGridComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFFACACACU))));
  public SolidColorBrush ComboBox_Static_Border
  {
   get { return (SolidColorBrush)GetValue(ComboBox_Static_BorderProperty); }
   set { SetValue(ComboBox_Static_BorderProperty, value); }
  }

  public static readonly DependencyProperty ComboBox_Static_GlyphProperty = DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(PropertyGridComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF606060U))));
  public SolidColorBrush ComboBox_Static_Glyph
  {
   get { return (SolidColorBrush)GetValue(ComboBox_Static_GlyphProperty); }
   set { SetValue(ComboBox_Static_GlyphProperty, value); }
  }

  public static readonly DependencyProperty ComboBox_Static_BackgroundProperty = DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(PropertyGridComboBox), new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xFFF0F0F0U), Func.ToColor(0xFFE5E5E5U), new Point(0, 1), new Point(0, 0))));
  public LinearGradientBrush ComboBox_Static_Background
  {
   get { return (LinearGradientBrush)GetValue(ComboBox_Static_BackgroundProperty); }
   set { SetValue(ComboBox_Static_BackgroundProperty, value); }
  }

  /// <summary>
  /// The brushes are copied into the resources only here, so setting these properties after the
  /// template is applied does not update these resource entries.
  /// </summary>
  public override void OnApplyTemplate () {
   Resources["NormalBorder"] = ComboBox_Static_Border;
   Resources["NormalBackground"] = ComboBox_Static_Background;
   Resources["NormalGlyph"] = ComboBox_Static_Glyph;
  }
  #endregion

  #region Events
  /// <summary>
  /// Holds a handler as a dependency property rather than a routed event; it is called with the
  /// sender and null event arguments, only on an OK close.
  /// </summary>
  public static readonly DependencyProperty ValueChangedProperty = DependencyProperty.Register("ValueChanged", typeof(RoutedEventHandler), typeof(PropertyGridComboBox), new PropertyMetadata());
  public RoutedEventHandler ValueChanged
  {
   get { return (RoutedEventHandler)GetValue(ValueChangedProperty); }
   set { SetValue(ValueChangedProperty, value); }
  }
  #endregion

  #region Event handlers

  /// <summary>
  /// ok records whether the popup is closing through OK, and view holds the grid snapshot taken
  /// when the popup opened.
  /// </summary>
  bool ok;
  object view;

  #region Popup
  private void Popup_Opened (object sender, EventArgs e) {
   // Reset on each opening, so any close not preceded by OK, such as Cancel, is treated as a
   // cancel.
   ok = false;
   if (ItemList != null) {
    if (Pg_pg.IsEmpty) {
     Pg_pg.FromList(ItemList);
    }

    // Taken before the user can edit, so Popup_Closed can put the grid back exactly as it was.
    view = Pg_pg.ToList();
    Result = Pg_pg.ToIni();
   }
  }

  private void Popup_Closed (object sender, EventArgs e) {
   if (ok) {
    Result = Pg_pg.ToIni();
    ValueChanged?.Invoke(sender, null);
   } else { // Restore before user edit
    // Discards the edits by reloading the snapshot, then drops it until the next opening takes a
    // new one.
    Pg_pg.FromListObj(view);
    view = null;
   }
  }

  private void Ok_btn_Click (object sender, RoutedEventArgs e) {
   // Must be set before the drop-down is closed, so that Popup_Closed sees the OK choice.
   ok = true;
   PropertyGridCombo.IsDropDownOpen = false;
  }

  private void Cancel_btn_Click (object sender, RoutedEventArgs e) {
   PropertyGridCombo.IsDropDownOpen = false;
  }
  #endregion

  #endregion
 }
}
