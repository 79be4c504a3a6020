using System.Windows;

namespace Utils.Controls
{
  /// <summary>One custom setting for a custom dialog may be saved to Ini. Derive from this base class to define what to store.</summary>
  public abstract class CustomDialogData
  {
    public CustomDialogPickerBase Dialog     { get; set; }  // Reference to the dialog this instance belongs to
    public CustomDialogPickerItem PickerItem { get; set; }  // Reference to the PickerItem that displays this instance in list
    public abstract void SaveToIni(IniFile ini);            // To be overridden in the derived class
  }

  /// <summary>Base class for the PickerItem, used with a dialog of specific type</summary>
  public class CustomDialogPickerItem : ItemBase 
  {
    public CustomDialogData Data   { get; set; }
    /// <summary>
    /// The setter does nothing, so the dialog can only change through Data.
    /// </summary>
    public CustomDialogPickerBase Dialog { get { return Data?.Dialog; } set {} }
    public override string DisplayValue { get { return Data.Dialog.Title; } }
    // If true, this instance s same as default - Then this event is not marked as modified: no need to save it in Ini unless changed.
    public override bool  IsDefault      { get { return Data.Dialog.TitleFontWeight == FontWeights.Normal; } }

    /// <summary>
    /// This links the data back to its item, so each data object points at the most recently
    /// constructed item.
    /// </summary>
    public CustomDialogPickerItem(CustomDialogData data) { Data = data; Data.PickerItem = this; }

    // == ItemBase virtual functions ===========

    /// <summary>Save Item to Ini. SaveSelection and SaveModified may call it, or can be called otherwise whenever needed. </summary>
    public override void SaveToIni(IniFile ini)
    {
      Data.SaveToIni(ini);
    }

    /// <summary>
    /// The new item shares the same Data, and building it moves Data.PickerItem to the clone.
    /// </summary>
    public override ItemBase Clone() { var item = new CustomDialogPickerItem(Data); item.Assign(this); return item; }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);
      var rhsItem = rhs as CustomDialogPickerItem; if (rhsItem==null) return; // Never do this

      // Only the reference is copied, so both items edit the same settings.
      Data = rhsItem.Data;
    }
  }
}
