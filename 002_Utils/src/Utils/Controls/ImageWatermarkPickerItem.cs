using System;
using System.Collections.Generic;
using System.Linq;
using TaskProcessor.Communicator;

namespace Utils.Controls
{
  ///<summary>PickerItem for the Watermark Picker in the ExtendedPickers library</summary>
  public class ImageWatermarkPickerItem : ItemBase
  {
    private Tp_ImageWatermark ptw;

    public string       PageRange           { get; set; }
    public PageRangeSelection PageRangeSelection       { get; set; }
    public string       ImagePath           { get; set; }
    public Position     AlignX              { get; set; }
    public Position     AlignY              { get; set; }
    public decimal      OffsetX             { get; set; }
    public decimal      OffsetY             { get; set; }
    public int          RotationAngle       { get; set; }
    public decimal      ImageSizePercent    { get; set; }
    public bool         SetOpacity          { get; set; }
    public int          ImageOpacity        { get; set; }
    public bool         ZOrderForeground    { get; set; }
    public bool         EmbedImage          { get; set; }
    public IList<byte>  EmbeddedImageData   { get; set; }    // If there's a hyperlink to a watermark file that cannot be retrieved, use saved image data if specified


    /// <summary>
    /// The same object is kept and written back by SaveToIni, so it stays linked to the caller's
    /// copy.
    /// </summary>
    public void Init(Tp_ImageWatermark p_ptw)
    {
      ptw = p_ptw;
      PageRange           = ptw.pageRange;
      ImagePath           = ptw.imagePath;
      AlignX              = ptw.horPos;
      AlignY              = ptw.verPos;
      OffsetX             = ptw.horOffset;
      OffsetY             = ptw.verOffset;
      RotationAngle       = ptw.rotationAngle;
      ImageSizePercent    = ptw.imageSizePercent;
      SetOpacity          = ptw.setOpacity;
      ImageOpacity        = ptw.opacity;
      ZOrderForeground    = ptw.zOrderForeground;
      PageRangeSelection         = ptw.pageRangeSelection;
      EmbedImage          = ptw.embedImage;
      // This holds a reference to the caller's data and does not copy it, while SaveToIni stores a
      // fresh array.
      EmbeddedImageData   = ptw.embeddedImageData;
    }
    
    /// <summary>Content to be displayed in the PickerItem, in the GridView and as the Content of the Watermark Picker</summary>
    public override string DisplayValue { get { return ImagePath; } }

    // == ItemBase virtual functions ===========

    /// <summary>Save Item to Ini. SaveSelection and SaveModified may call it, or can be called otherwise whenever needed. </summary>
    public override void  SaveToIni(IniFile ini)
    {
      ptw.pageRange             = PageRange;
      ptw.imagePath             = ImagePath;
      ptw.horPos                = AlignX;
      ptw.verPos                = AlignY;
      ptw.horOffset             = (decimal)OffsetX;
      ptw.verOffset             = (decimal)OffsetY;
      ptw.rotationAngle         = RotationAngle;
      ptw.imageSizePercent      = ImageSizePercent;
      ptw.setOpacity            = SetOpacity;
      ptw.opacity               = ImageOpacity;
      ptw.zOrderForeground      = ZOrderForeground;
      ptw.pageRangeSelection    = PageRangeSelection;
      ptw.embedImage            = EmbedImage;
      // Null image data stays null, and any other list is copied into a new array.
      ptw.embeddedImageData     = EmbeddedImageData?.ToArray();

      // The enabled flag is read from the ini under the item name plus "Enabled", so it has to be
      // written before this save to take effect.
      ptw.enabled               = ini.GetBool(Section, Name + "Enabled");

      // This must come last, after every field of ptw is set, because it writes the whole object
      // out.
      ptw.Set(ini, Section, Name); // Convert ptw and Save to Ini
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);
      var rhsItem = rhs as ImageWatermarkPickerItem; if (rhsItem==null) return; // Never do this

      ptw = rhsItem.ptw;
      PageRange = rhsItem.PageRange;
      ImagePath = rhsItem.ImagePath;
      AlignX = rhsItem.AlignX;
      AlignY = rhsItem.AlignY;
      OffsetX = rhsItem.OffsetX;
      OffsetY = rhsItem.OffsetY;
      RotationAngle = rhsItem.RotationAngle;
      ImageSizePercent = rhsItem.ImageSizePercent;
      SetOpacity = rhsItem.SetOpacity;
      ImageOpacity = rhsItem.ImageOpacity;
      ZOrderForeground = rhsItem.ZOrderForeground;
      PageRangeSelection = rhsItem.PageRangeSelection;
      EmbedImage = rhsItem.EmbedImage;
      // The image data list is shared with the source item rather than copied.
      EmbeddedImageData = rhsItem.EmbeddedImageData;
    }
    public override ItemBase Clone() { var item = new ImageWatermarkPickerItem(); item.Assign(this); return item; }
  }
}
