using System;
using System.Collections.Generic;
using System.Windows.Media;
using TaskProcessor.Communicator;

namespace Utils.Controls
{
  ///<summary>PickerItem for the Watermark Picker in the ExtendedPickers library</summary>
  public class TextWatermarkPickerItem : ItemBase
  {
    private Tp_TextWatermark ptw;

    public string       PageRange         { get; set; }
    public PageRangeSelection PageRangeSelection     { get; set; }
    public bool         ForPrinting       { get; set; }
    public string       Text              { get; set; }
    public Position     AlignX            { get; set; }
    public Position     AlignY            { get; set; }
    public decimal      OffsetX           { get; set; }
    public decimal      OffsetY           { get; set; }
    public Measurement.LengthUnit Unit              { get; set; }
    public int          RotationAngle     { get; set; }    
    public string       Family            { get; set; }
    public decimal      Size              { get; set; }
    public Measurement.LengthUnit SizeUnit          { get; set; }
    public bool         Bold              { get; set; } // From font
    public bool         Italic            { get; set; }
    public bool         Underline         { get; set; }
    public bool         ZOrderForeground  { get; set; }
    public bool         IgnoreHardMarginsOnPage { get; set; }
    public bool         TextWrap          { get; set; }
    public SolidColorBrush TextColor      { get; set; }
    public SolidColorBrush BackgroundColor{ get; set; }

    // Here they may define additional macro substitutions
    public List<Tuple<string,object>> AdditionalMacros { get; set; }

    public Tp_TextWatermark DefaultWatermark { get; set; }
    public void Init(Tp_TextWatermark p_ptw)
    {
      // The same object is kept and written back by SaveToIni, so changes made on save show up in
      // whoever passed it in.
      ptw = p_ptw;
      PageRange       = ptw.pageRange;
      PageRangeSelection     = ptw.pageRangeSelection;
      ForPrinting     = ptw.forPrinting;
      Text            = ptw.template;
      // An empty template falls back to the page number macro, so the watermark always has some
      // text to show.
      if (Text.IsNullOrEmpty())
        Text = "{SrcFilePageNo}";
      AlignX          = ptw.horPos;
      AlignY          = ptw.verPos;
      OffsetX         = ptw.horOffset;
      OffsetY         = ptw.verOffset;
      Unit            = ptw.units;
      RotationAngle   = ptw.rotationAngle;
      ZOrderForeground= ptw.zOrderForeground;
      IgnoreHardMarginsOnPage = ptw.ignoreHardMarginsOnPage;
      TextWrap        = ptw.textWrap;
      Family          = ptw.font.family;
      Size            = ptw.font.size;
      SizeUnit        = ptw.font.sizeUnit;
      Bold            = ptw.font.IsBold;
      Italic          = ptw.font.italic;
      Underline       = ptw.font.underline;
      TextColor       = new SolidColorBrush(Func.ToColor(ptw.font.color));
      BackgroundColor = new SolidColorBrush(Func.ToColor(ptw.backgroundColor));
      AdditionalMacros = null;
    
      // Dflt.template will be null on Watermarks that were never saved in Ini
      if (DefaultWatermark!=null && DefaultWatermark.template.IsNullOrEmpty())
      {
        DefaultWatermark = DefaultWatermark.Clone();
        DefaultWatermark.template = "{SrcFilePageNo}";
      }
    }
    
    /// <summary>Content to be displayed in the PickerItem, in the GridView and as the Content of the Watermark Picker</summary>
    public override string DisplayValue { get { return Text; } }

    // == ItemBase virtual functions ===========

    // If true, this instance s same as default - Then this event is not marked as modified: no need to save it in Ini unless changed.
    public override bool IsDefault      { get { return DefaultWatermark == null || DefaultWatermark.Equals(ptw); } }

    /// <summary>Save Item to Ini. SaveSelection and SaveModified may call it, or can be called otherwise whenever needed. </summary>
    public override void SaveToIni(IniFile ini)
    {
      // ForPrinting and AdditionalMacros are not written back here.
      ptw.template              = Text;
      ptw.horPos                = AlignX;
      ptw.verPos                = AlignY;
      // These casts change nothing because both sides are already decimal.
      ptw.horOffset             = (decimal)OffsetX;
      ptw.verOffset             = (decimal)OffsetY;
      ptw.units                 = Unit;
      ptw.rotationAngle         = RotationAngle;
      ptw.ignoreHardMarginsOnPage = IgnoreHardMarginsOnPage;
      ptw.textWrap              = TextWrap;
      ptw.zOrderForeground      = ZOrderForeground;
      ptw.pageRange             = PageRange;
      ptw.pageRangeSelection    = PageRangeSelection;

      ptw.font.family           = Family;
      ptw.font.size             = Size;
      ptw.font.sizeUnit         = SizeUnit;
      ptw.font.SetBold(Bold);
      ptw.font.italic           = Italic;
      ptw.font.underline        = Underline;
      ptw.font.color            = Func.ToUint(TextColor.Color);

      ptw.backgroundColor       = Func.ToUint(BackgroundColor.Color);

      // The enabled flag is read from the ini under the item name plus "Enabled", not taken from
      // this item, so it has to be written before this save to take effect.
      ptw.enabled               = ini.GetBool(Section, Name + "Enabled");

      // This must come last, after every field of ptw is set, because it writes the whole object
      // out.
      ptw.Set(ini, Section, Name); // Convert ptw and Save to Ini
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);
      var rhsItem = rhs as TextWatermarkPickerItem; if (rhsItem==null) return; // Never do this

      ptw              = rhsItem.ptw;
      ForPrinting      = rhsItem.ForPrinting;
      Text             = rhsItem.Text;
      AlignX           = rhsItem.AlignX;
      AlignY           = rhsItem.AlignY;
      OffsetX          = rhsItem.OffsetX;
      OffsetY          = rhsItem.OffsetY;
      Unit             = rhsItem.Unit;
      RotationAngle    = rhsItem.RotationAngle;
      IgnoreHardMarginsOnPage= rhsItem.IgnoreHardMarginsOnPage;
      TextWrap         = rhsItem.TextWrap;
      ZOrderForeground = rhsItem.ZOrderForeground;
      PageRange        = rhsItem.PageRange;
      PageRangeSelection      = rhsItem.PageRangeSelection;
      Family           = rhsItem.Family;
      Size             = rhsItem.Size;
      SizeUnit         = rhsItem.SizeUnit;
      Bold             = rhsItem.Bold;
      Italic           = rhsItem.Italic;
      Underline        = rhsItem.Underline;
      TextColor        = rhsItem.TextColor;
      BackgroundColor  = rhsItem.BackgroundColor;
      // The macro list is shared with the source item rather than copied.
      AdditionalMacros = rhsItem.AdditionalMacros;

      // This writes into the existing DefaultWatermark object when there is one; otherwise a copy
      // of the source default is taken.
      if (DefaultWatermark == null)
        DefaultWatermark = rhsItem.DefaultWatermark == null ? null : rhsItem.DefaultWatermark.Clone();
      else
        DefaultWatermark.Assign(rhsItem.DefaultWatermark);
    }
    public override ItemBase Clone() { var item = new TextWatermarkPickerItem(); item.Assign(this); return item; }
  }
}
