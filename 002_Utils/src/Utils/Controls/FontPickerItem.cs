using System;
using System.Windows.Media;

namespace Utils.Controls
{
  ///<summary>Font PickerItem for the ExtendedPickers</summary>
  public class FontPickerItem : ItemBase
  {
    public string        Family  { get; set; }
    public decimal       Size    { get; set; }
    public bool          Bold    { get; set; }
    public bool          Italic  { get; set; }
    public bool          Underline { get; set; }
    public SolidColorBrush TextColor { get; set; }
    public CharacterSet  Charset { get; set; }
    public Measurement.LengthUnit SizeUnit { get; set; } = Measurement.LengthUnit.Point72;
    public TaskProcessor.Communicator.Tp_Font DefaultFont { get; set; }

    /// <summary>Content to be displayed in the dialog list and as the Content of the FontPicker</summary>
    public override string DisplayValue
    {
      // Decimal commas become points so the summary reads the same under any culture, and the
      // color is shown as eight hex digits, alpha first, matching the format SaveToIni writes.
      get { return $"{Family}, {Size.ToString().Replace(',','.')}, {SizeUnit}, {Bold}, {Italic}, {Underline}, 0x{Func.ToUint(TextColor.Color):X8}, {Charset}"; }
    }

    // If true, this instance s same as default - Then this event is not marked as modified: no need to save it in Ini unless changed.
    public override bool  IsDefault      { get { return DefaultFont==null || DefaultFont.ToString()==DisplayValue; } }
    
    /// <summary>Save Item to Ini. SaveSelection and SaveModified may call it, or can be called otherwise whenever needed. </summary>
    public override void  SaveToIni(IniFile ini)
    {
      // Each value goes into its own numbered slot of the same key, and this order from 0 to 7
      // must match the order used when the entry is read back.
      ini.SetString(Section, Name, Family,  0);
      ini.SetDecimal (Section, Name, Size,    1);
      // The bold flag is stored as a font weight, 800 for bold and 400 for normal, so any other
      // weight is lost on save.
      ini.SetInt   (Section, Name, Bold?FW.EXTRABOLD:FW.NORMAL, 2);
      ini.SetBool  (Section, Name, Italic,  3);
      ini.SetBool  (Section, Name, Underline, 4);
      ini.SetUInt  (Section, Name, Func.ToUint(TextColor.Color),  5, "{0:X8}");
      ini.SetInt   (Section, Name, (int)SizeUnit,  6);
      ini.SetInt   (Section, Name, (int)Charset,  7);
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);
      var rhsItem = rhs as FontPickerItem; if (rhsItem==null) return; // Never do this

      // Charset is copied too, so a clone shows and saves the same Charset.
      Family     = rhsItem.Family;
      Size       = rhsItem.Size;
      Bold       = rhsItem.Bold;
      Italic     = rhsItem.Italic;
      Underline  = rhsItem.Underline;
      TextColor  = rhsItem.TextColor;
      SizeUnit   = rhsItem.SizeUnit;
      Charset    = rhsItem.Charset;
      // This writes into the existing DefaultFont object; when this instance has none yet, it
      // takes the source's DefaultFont reference instead.
      if (DefaultFont==null) DefaultFont = rhsItem.DefaultFont;
      else DefaultFont.Assign(rhsItem.DefaultFont);
    }
    public override ItemBase  Clone()          { var item = new FontPickerItem(); item.Assign(this); return item; }
  }
}
