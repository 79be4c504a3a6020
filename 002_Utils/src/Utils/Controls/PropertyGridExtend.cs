/*
 * Defines the row items a property grid shows and saves back to an INI file. ItemBase keeps the
 * shared metadata: INI section and key, group names, display text, tooltip and converter. It also
 * raises change notifications and gives rows whose DisplayName is "---" separator styling.
 * Subclasses supply the displayed value, a default test, SaveToIni and Clone, and copy their own
 * fields in an Assign override that chains to the base. StringItem is the text case, and
 * LBWCBX_DataItem is a separate name/value pair class.
 */
using System.Windows.Documents;
using System.Windows;
using System;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Collections.Generic;
using System.ComponentModel;

namespace Utils.Controls {
 public abstract class ItemBase : INotifyPropertyChanged {
  #region INotifyPropertyChanged

  public event PropertyChangedEventHandler PropertyChanged;

  /// <summary>
  /// A null or empty name follows the usual INotifyPropertyChanged convention that all properties
  /// of the object may have changed.
  /// </summary>
  public virtual void OnPropertyChanged (string propertyName = null) {
   var eh = PropertyChanged;
   if (eh != null) {
    eh(this, new PropertyChangedEventArgs(propertyName));
   }
  }
  #endregion

  #region Settable properties

  public string Section { get; set; } = "General";
  public bool Enabled { get; set; } = true;
  public virtual bool SaveDefaultValueToo { get; set; } = true;
  string _groupName;
  public string GroupName
  {
   // Falls back to Section while unset; for example, an item left with the default Section and no
   // group shows under "General".
   get { return _groupName ?? Section; }
   set {
    if (_groupName != value) {
     _groupName = value;
    }
   }
  }
  public string SubGroup1 { get; set; }
  public string Format { get; set; }
  public int SaveIndex { get; set; }
  string _name;
  public string Name
  {
   get { return _name; }
   set {
    if (_name != value) {
     _name = value;
     // DisplayName copies Name only while it is still null, so an explicit DisplayName is never
     // overwritten by later Name changes.
     if (DisplayName == null) {
      DisplayName = _name;
     }
    }
   }
  }

  public string DisplayName { get; set; }
  public List<Inline> Inlines { get; set; }
  // Additional info
  public string HelpTooltip { get; set; }

  public Func<ItemBase, object> ValueConverter { get; set; }

  // Virtuals to override

  public virtual string DisplayValue {
   get
   {   // overridden in each subclass to provide a string representation
    return "?";
   }
  }

  public virtual bool IsDefault {
   get { return true; }
  }

  #endregion

  #region Value colors state

  public SolidColorBrush ValueColor
  {
   // Read from static members of PropertyGrid, so every item reports the same brushes.
   get { return PropertyGrid.ValueColor; }
  }

  public SolidColorBrush PlaceholderValueColor
  {
   get { return PropertyGrid.PlaceholderValueColor; }
  }
  #endregion

  #region  Visual state "Properties

  /// <summary>
  /// Height of row showing Item.ie displayName+value
  /// </summary>
  public double RowHeight
  {
   // A "---" row is drawn as a 1-unit-high separator line; NaN for other rows leaves the height to
   // layout.
   get { return DisplayName == "---" ? 1.0 : double.NaN; }
   set { }
  }

  /// <summary>
  /// Row Background
  /// </summary>
  public SolidColorBrush RowBackground
  {
   get { return DisplayName == "---" ? new SolidColorBrush(Func.ToColor(0xFFF0F0F0U)) : null; }
   set { }
  }

  /// <summary>
  /// Row margin
  /// </summary>
  public Thickness RowMargin
  {
   // The separator gets a -1 right margin and no side insets, while normal rows are inset by 10 on
   // the left and right.
   get { return DisplayName == "---" ? new Thickness(0, 0, -1, 0) : new Thickness(10, 0, 10, 0); }
   set { }
  }
  #endregion

  #region methods

  /// <summary>
  /// Write property back to ini.
  /// </summary>
  public abstract void SaveToIni(IniFile ini);

  // Create copy
  public abstract ItemBase Clone();

  /// <summary>
  /// Name is assigned before DisplayName, so even if the Name setter fills DisplayName, it ends up
  /// equal to rhs.DisplayName.
  /// </summary>
  protected virtual void Assign(ItemBase rhs) {
   GroupName = rhs.GroupName;
   SubGroup1 = rhs.SubGroup1;
   Section = rhs.Section;
   Format = rhs.Format;
   SaveIndex = rhs.SaveIndex;
   Name = rhs.Name;
   DisplayName = rhs.DisplayName;
   HelpTooltip = rhs.HelpTooltip;
   Enabled = rhs.Enabled;
   ValueConverter = rhs.ValueConverter;
  }

  #endregion

  #region Constructor

  protected ItemBase() {
  }
  #endregion
 }

 #region Derived types.

 public class StringItem : ItemBase {

  #region Settable

  private string _text;
  public string Text
  {
   get { return _text; }
   set {
    if (_text != value) {
     _text = value;
     // The empty name signals that all properties changed, so bindings to DisplayValue, IsDefault
     // and FontWeight refresh along with Text.
     OnPropertyChanged(""); // display value tells change
    }
   }
  }

  #region Settable when creating list

  public string DefaultValue { get; set; }

  #endregion

  public override string DisplayValue
  {
   get {
    return Text;
   }
  }

  public override bool IsDefault
  {
   get {
    // With no DefaultValue set, any text counts as default; otherwise only an exact,
    // case-sensitive match does.
    return DefaultValue == null || Text == DefaultValue;
   }
  }

  public FontWeight FontWeight
  {
   get {
    // Bold marks a value that differs from its default.
    return IsDefault ? FontWeights.Normal : FontWeights.Bold;
   }
   set {
   }
  }
  #endregion

  #region methods

  public override void SaveToIni(IniFile ini) {
   ini.SetString(Section, Name, Text, 0);
  }

  public override ItemBase Clone() {
   StringItem rv = new StringItem();
   rv.Assign(this);
   return rv;
  }

  protected override void Assign(ItemBase rhs) {
   base.Assign(rhs);
   // When rhs is another ItemBase subclass, only the base fields are copied and Text and
   // DefaultValue keep their current values.
   StringItem rhss = rhs as StringItem;
   if (rhss != null) {
    Text = rhss.Text;
    DefaultValue = rhss.DefaultValue;
   }
  }

  #endregion
 }



 public class LBWCBX_DataItem {
  public object Name { get; set; }
  public string Value { get; set; }
  public double IsSeparator
  {
   // Returns NaN when Name is a string and 3.0 otherwise, including when Name is null.
   get { return Name is string ? Double.NaN : 3.000; }
   set {
   }
  }

  public bool Enabled { get; set; } = true;
  public override string ToString() {
   var s = Name as string;
   // Any Name that is not a string, including null, displays as "???".
   return s != null ? s : "???";
  }
 }
 #endregion
}
