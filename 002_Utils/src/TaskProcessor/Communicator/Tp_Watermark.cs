/*
 * Holds watermark settings and their INI persistence: a base class with placement, rotation,
 * colour, opacity and page-range fields, plus text, image and barcode variants. Each class pairs
 * Get and Set over the same key names, so an object written with Set reads back through Get.
 * Subclasses call the base version first and then handle their own keys under the same prefix.
 * Assign copies and Equals compares field by field, and the subclass overrides act only on an
 * argument of their own type. The barcode variant changes the protected defaults in its
 * constructor, so Get falls back to its own background colour and image size.
 */
using System;
using System.Linq;

using Utils;

namespace TaskProcessor.Communicator
{
    public class Tp_WatermarkBase : Tp_Base
    {
	// common fields
        public bool      enabled = false ;
        public PageRangeSelection pageRangeSelection = PageRangeSelection.All;
        public string    pageRange = "all" ;
        public Position  horPos = Position.super ;
        public Position  verPos = Position.super ;
        public decimal   horOffset = 0 ;
        public decimal   verOffset = 0 ;
        public Measurement.LengthUnit units = Measurement.LengthUnit.Percent ;
        public int       rotationAngle = 0 ;
        public bool      rotationClockwise = true ;
        /// <summary>
        /// Starting value for a fresh object; Get falls back to defBackgroundColor instead, which
        /// the barcode subclass raises.
        /// </summary>
        public uint      backgroundColor = 0xFFFFFF ;
        public bool      ignoreHardMarginsOnPage = false ;
        public bool      zOrderForeground = true ;
        public string    url ;
        public bool      setOpacity = false ;
        public int       opacity = 100 ;
        /// <summary>
        /// Get falls back to defImageSizePercent, which is -1 here and 20 for barcodes.
        /// </summary>
        public decimal   imageSizePercent = -1 ;

        /// <summary>
        /// Decides whether IgnoreHardMarginsOnPage is read and written at all.
        /// </summary>
        public bool      forPrinting = true;

	// protected
        protected uint  defBackgroundColor = 0xFFFFFF ;
        protected int   defImageSizePercent = -1 ;

        public uint   DefBackgroundColor => defBackgroundColor;

        /// <summary>
        /// Copies every public setting field from rhs; a null rhs leaves this object unchanged. The
        /// protected defaults are not copied.
        /// </summary>
        public virtual void Assign(in Tp_WatermarkBase rhs)
        {
            if(rhs != null)
            {
                this.enabled                = rhs.enabled          ;
                this.forPrinting            = rhs.forPrinting      ;
                this.pageRange              = rhs.pageRange             ;
                this.pageRangeSelection     = rhs.pageRangeSelection    ;
                this.backgroundColor        = rhs.backgroundColor       ;
                this.rotationAngle          = rhs.rotationAngle         ;
                this.rotationClockwise      = rhs.rotationClockwise     ;
                this.horPos                 = rhs.horPos                ;
                this.verPos                 = rhs.verPos                ;
                this.horOffset              = rhs.horOffset             ;
                this.verOffset              = rhs.verOffset             ;
                this.units                  = rhs.units                 ;
                this.ignoreHardMarginsOnPage= rhs.ignoreHardMarginsOnPage;
                this.zOrderForeground       = rhs.zOrderForeground      ;
                this.url                    = rhs.url                   ;
                this.setOpacity             = rhs.setOpacity            ;
                this.opacity                = rhs.opacity               ;
                this.imageSizePercent       = rhs.imageSizePercent      ;
            }
        }


        /// <summary>
        /// Overwrites each field from the section and uses the given default for any missing key,
        /// so a reused object keeps no old values, except as noted below.
        /// </summary>
        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            this.enabled                = ini.GetBool  (section, entryNamePrefix + "Enabled"                , false                     );
            this.pageRange              = ini.GetString(section, entryNamePrefix + "PageRange"              , "all"                     );
            // This key takes no entryNamePrefix, so all watermarks stored in the same section read
            // and write one shared PageRangeSelection value.
            this.pageRangeSelection     = (PageRangeSelection)ini.GetInt(section, "PageRangeSelection", (int)PageRangeSelection.All);
            this.backgroundColor        = ini.GetUInt  (section, entryNamePrefix + "BackgroundColor"        , defBackgroundColor        );
            this.rotationAngle          = ini.GetInt   (section, entryNamePrefix + "RotationAngle"          , 0                         );
            this.rotationClockwise      = ini.GetBool  (section, entryNamePrefix + "RotationClockwise"      , true                      );
            // The stored number is cast straight to the enum, so a number with no matching member
            // is kept as it is.
            this.horPos                 = (Position)ini.GetInt(section            , entryNamePrefix + "HorPos", (int)Position.super);
            this.verPos                 = (Position)ini.GetInt(section            , entryNamePrefix + "VerPos", (int)Position.super);
            this.horOffset              = ini.GetDecimal (section , entryNamePrefix + "HorOffset", 0M);
            this.verOffset              = ini.GetDecimal (section , entryNamePrefix + "VerOffset", 0M);
            this.units                  = (Measurement.LengthUnit)ini.GetInt(section , entryNamePrefix + "Units"  , (int)Measurement.LengthUnit.Percent);
            this.zOrderForeground       = ini.GetBool  (section , entryNamePrefix + "ZOrderForeground"      , true );
            this.url                    = ini.GetString(section , entryNamePrefix + "Url", null                   );
            this.setOpacity             = ini.GetBool  (section , entryNamePrefix + "SetOpacity", false           );
            this.opacity                = ini.GetInt   (section , entryNamePrefix + "Opacity"   , 100             );
            this.imageSizePercent       = ini.GetDecimal (section , entryNamePrefix + "ImageSizePercent", defImageSizePercent );
            this.forPrinting            = ini.GetBool  (section , entryNamePrefix + "ForPrinting", true);

            // When ForPrinting is false, ignoreHardMarginsOnPage keeps its previous value: false
            // on a fresh object, or whatever an earlier Get or Assign left there.
            if(forPrinting)
            {
                this.ignoreHardMarginsOnPage = ini.GetBool(section, entryNamePrefix + "IgnoreHardMarginsOnPage", false);
            }

            return;
        }


        /// <summary>
        /// Writes the same keys Get reads, so Set followed by Get on the same section and prefix
        /// restores the fields.
        /// </summary>
        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            ini.SetBool  (section,entryNamePrefix + "Enabled"                   , enabled                   );
            ini.SetString(section,entryNamePrefix + "PageRange"                 , pageRange                 );
            ini.SetInt   (section,"PageRangeSelection"                         , (int)pageRangeSelection   );
            // Written as eight hex digits; for example 0xFFFFFF is stored as "00FFFFFF".
            ini.SetUInt  (section,entryNamePrefix + "BackgroundColor"           , backgroundColor, format: "{0:X8}" );
            ini.SetInt   (section,entryNamePrefix + "RotationAngle"             , rotationAngle             );
            ini.SetBool  (section,entryNamePrefix + "RotationClockwise"         , rotationClockwise         );
            ini.SetInt   (section,entryNamePrefix + "HorPos"                    , (int)horPos               );
            ini.SetInt   (section,entryNamePrefix + "VerPos"                    , (int)verPos               );
            ini.SetDecimal (section,entryNamePrefix + "HorOffset"                 , horOffset                 );
            ini.SetDecimal (section,entryNamePrefix + "VerOffset"                 , verOffset                 );
            ini.SetInt   (section,entryNamePrefix + "Units"                     , (int)units                );
            ini.SetBool  (section,entryNamePrefix + "ZOrderForeground"          , zOrderForeground          );
            ini.SetString(section,entryNamePrefix + "Url"                       , url                       );
            ini.SetBool  (section,entryNamePrefix + "SetOpacity"                , setOpacity                );
            ini.SetInt   (section,entryNamePrefix + "Opacity"                   , opacity                   );
            ini.SetDecimal (section,entryNamePrefix + "ImageSizePercent"          , imageSizePercent          );
            ini.SetBool  (section,entryNamePrefix + "ForPrinting"               , forPrinting               );

            // With forPrinting false no IgnoreHardMarginsOnPage key is written, and one already in
            // the section is left as it was.
            if(forPrinting)
            {
                ini.SetBool(section, entryNamePrefix + "IgnoreHardMarginsOnPage", ignoreHardMarginsOnPage);
            }


            return;
        }

        /// <summary>
        /// An overload taking a watermark, not an override of object.Equals, so collections and ==
        /// do not use it. It compares field by field, and pageRange uses string value equality.
        /// </summary>
        public virtual bool Equals(in Tp_WatermarkBase rhs)
        {
            return rhs != null
                && enabled                  == rhs.enabled                  
                && forPrinting              == rhs.forPrinting          
                && pageRange                == rhs.pageRange                
                && pageRangeSelection       == rhs.pageRangeSelection                
                && backgroundColor          == rhs.backgroundColor          
                && rotationAngle            == rhs.rotationAngle            
                && rotationClockwise        == rhs.rotationClockwise        
                && horPos                   == rhs.horPos                   
                && verPos                   == rhs.verPos                   
                && horOffset                == rhs.horOffset                
                && verOffset                == rhs.verOffset                
                && units                    == rhs.units                    
                && ignoreHardMarginsOnPage  == rhs.ignoreHardMarginsOnPage
                && zOrderForeground         == rhs.zOrderForeground
                && url.EqualsNullSafe(rhs.url)
                && setOpacity               == rhs.setOpacity               
                && opacity                  == rhs.opacity                  
                && imageSizePercent         == rhs.imageSizePercent
                ;
        }
    }

    /// <summary>
    /// Text watermark: adds the template text, a font, margins and the embed-font and wrap flags to
    /// the base settings.
    /// </summary>
    public class Tp_TextWatermark : Tp_WatermarkBase
    {
        public string    template = "" ;
        /// <summary>
        /// Each instance owns its font and margins objects; Assign and Get fill them in place
        /// rather than replacing them.
        /// </summary>
        public Tp_Font   font = new Tp_Font() ;
        public Tp_Margins margins = new Tp_Margins();
        public bool      embedFont = false ;
        public bool      textWrap  = true;

        public static Tp_TextWatermark FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            Tp_TextWatermark wmark = new Tp_TextWatermark();
            wmark.Get(ini, section, entryNamePrefix);
            return wmark;
        }

        public Tp_TextWatermark Clone()
        {
            return base.Clone<Tp_TextWatermark>();
        }

        /// <summary>
        /// An argument that is null or not a text watermark changes nothing, not even the base
        /// fields.
        /// </summary>
        public override void Assign(in Tp_WatermarkBase _rhs)
        {
            Tp_TextWatermark rhs = _rhs as Tp_TextWatermark;
            if (rhs != null)
            {
                // An argument passed with the in modifier must have exactly the parameter's type,
                // hence this local of type Tp_WatermarkBase; the other subclasses follow the same
                // pattern.
                Tp_WatermarkBase _rhsWmb = rhs;
                base.Assign(in _rhsWmb);

                this.template   = rhs.template;
                this.font.Assign(in rhs.font);
                this.margins.Assign(rhs.margins);
                this.embedFont  = rhs.embedFont;
                this.textWrap = rhs.textWrap;

                return;
            }

            return;
        }


        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            base.Get(ini, section, entryNamePrefix);
            this.template   = ini.GetString(section, entryNamePrefix + "Template"   , ""      );
            // Font and margins read their own keys with the same prefix, so all of a text
            // watermark's keys sit together in one section.
            this.font.Get(in ini, section, entryNamePrefix);
            this.margins.Get(ini, section, entryNamePrefix);
            this.embedFont  = ini.GetBool(section, entryNamePrefix + "EmbedFont"    , false   );
            this.textWrap = ini.GetBool(section, entryNamePrefix + "TextWrap", true);
            return;
        }


        public override void Set( IniFile ini, string section, string entryNamePrefix)
        {
            base.Set(ini, section, entryNamePrefix);
            ini.SetString(section,entryNamePrefix + "Template"   , this.template    );
            this.font.Set(ini, section, entryNamePrefix);
            this.margins.Set(ini, section, entryNamePrefix);
            ini.SetBool  (section,entryNamePrefix + "EmbedFont"  , embedFont        );
            ini.SetBool(section, entryNamePrefix + "TextWrap", textWrap);
            return;
        }

        /// <summary>
        /// Returns false for null or for any argument that is not a text watermark, even when all
        /// the base fields match.
        /// </summary>
        public override bool Equals(in Tp_WatermarkBase _rhs)
        {
            Tp_TextWatermark rhs = _rhs as Tp_TextWatermark;
            if (rhs != null)
            {
                Tp_WatermarkBase _rhsWmb = rhs;
                return base.Equals(in _rhsWmb)
                    && this.template == rhs.template
                    && this.font.Equals(in rhs.font)
                    && this.margins.Equals(in rhs.margins)
                    && this.embedFont == rhs.embedFont
                    && textWrap == rhs.textWrap;
            }

            return false;

        }
    }

    /// <summary>
    /// Image watermark: adds an image path and, optionally, the image bytes stored in the INI data
    /// itself.
    /// </summary>
    public class Tp_ImageWatermark : Tp_WatermarkBase
    {
        public string imagePath;

        public bool embedImage = false;
        /// <summary>
        /// Raw image bytes; Set removes the key when this is null or empty.
        /// </summary>
        public byte[] embeddedImageData = null;

        public static Tp_ImageWatermark FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            Tp_ImageWatermark wmark = new Tp_ImageWatermark();
            wmark.Get(ini, section, entryNamePrefix);
            return wmark;
        }

        public Tp_ImageWatermark Clone()
        {
            return base.Clone<Tp_ImageWatermark>();
        }

        public override void Assign(in Tp_WatermarkBase _rhs)
        {
            Tp_ImageWatermark rhs = _rhs as Tp_ImageWatermark;
            if (rhs != null)
            {
                Tp_WatermarkBase _rhsWmb = rhs;
                base.Assign(in _rhsWmb);

                imagePath       = rhs.imagePath;
                embedImage      = rhs.embedImage;
                // ToArray gives this object its own buffer, so later changes to either array do
                // not show in the other; null stays null.
                embeddedImageData = rhs.embeddedImageData?.ToArray();       // get a copy
                return;
            }

            return;

        }


        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            base.Get(ini, section, entryNamePrefix);
            imagePath       = ini.GetString(section, entryNamePrefix + "ImagePath"      , "");
            embedImage      = ini.GetBool  (section, entryNamePrefix + "EmbedImage"     , false);
            embeddedImageData = ini.GetBytes(section, entryNamePrefix + "EmbeddedImageData");
            return;
        }


        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            base.Set(ini, section, entryNamePrefix);
            ini.SetString(section,entryNamePrefix + "ImagePath"     , imagePath         );
            ini.SetBool  (section,entryNamePrefix + "EmbedImage"    , embedImage        );

            // Removing the key keeps an older stored image from surviving a Set after the data was
            // cleared.
            if(embeddedImageData.IsNullOrEmpty())
            {
                ini.RemoveKey(section, entryNamePrefix + "EmbeddedImageData");
            }
            else
            {
                ini.SetBytes(section, entryNamePrefix + "EmbeddedImageData", embeddedImageData);
            }

            return;
        }

        /// <summary>
        /// Compares the image bytes through Func.ByteArrayEquals rather than by reference, so two
        /// watermarks holding separate copies of the same image can be equal.
        /// </summary>
        public override bool Equals(in Tp_WatermarkBase _rhs)
        {
            Tp_ImageWatermark rhs = _rhs as Tp_ImageWatermark;
            if (rhs != null)
            {
                Tp_WatermarkBase _rhsWmb = rhs;
                return base.Equals(in _rhsWmb)
                    && this.imagePath == rhs.imagePath
                    && this.embedImage == rhs.embedImage
                    && Func.ByteArrayEquals(this.embeddedImageData, rhs.embeddedImageData) == true;
            }

            return false;
        }

    }

    /// <summary>
    /// Barcode watermark: adds the encoded contents, symbology, size, margin, flags and the font of
    /// the barcode's text.
    /// </summary>
    public class Tp_BarcodeWatermark : Tp_WatermarkBase
    {
        public string contents = "";

        public BarcodeFormat format = BarcodeFormat.CODE_128;
        public decimal width = 300;
        public decimal height = 300;
        public decimal margin = 0;
        public bool pureBarcode = false;
        public bool GS1Format = false;

        public Tp_Font font = new Tp_Font() { family = "Arial", size = 5.0M };


        /// <summary>
        /// Base field initialisers run before this body, so both the current values and the
        /// protected defaults are raised here. A fresh barcode has background 0xFFFFFFFF and image
        /// size 20, and Get falls back to the same values for missing keys.
        /// </summary>
        public Tp_BarcodeWatermark()
        {
            backgroundColor = defBackgroundColor = 0xFFFFFFFF;
            imageSizePercent = defImageSizePercent = 20;
        }

        public static Tp_BarcodeWatermark FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            Tp_BarcodeWatermark wmark = new Tp_BarcodeWatermark();
            wmark.Get(ini, section, entryNamePrefix);
            return wmark;
        }

        public Tp_BarcodeWatermark Clone()
        {
            return base.Clone<Tp_BarcodeWatermark>();
        }

        public override void Assign(in Tp_WatermarkBase _rhs)
        {
            Tp_BarcodeWatermark rhs = _rhs as Tp_BarcodeWatermark;
            if (rhs != null)
            {
                Tp_WatermarkBase _rhsWmb = rhs;
                base.Assign(in _rhsWmb);

                contents = rhs.contents;
                format = rhs.format;
                width = rhs.width;
                height = rhs.height;
                margin = rhs.margin;
                pureBarcode = rhs.pureBarcode;
                GS1Format = rhs.GS1Format;

                // Takes a clone of rhs.font instead of its reference, unlike the text watermark,
                // which copies into its existing font.
                font = rhs.font.Clone();
                return;
            }

            return;

        }


        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            base.Get(ini, section, entryNamePrefix);
            contents = ini.GetString(section, entryNamePrefix + "Contents", "");
            format = (BarcodeFormat)ini.GetInt(section, entryNamePrefix + "Format", (int)BarcodeFormat.CODE_128);
            width = ini.GetDecimal(section, entryNamePrefix + "Width", 300);
            // Set writes this key with the same spelling; the two must stay identical for the
            // value to read back.
            height = ini.GetDecimal(section, entryNamePrefix + "Hegiht", 300);
            margin = ini.GetDecimal(section, entryNamePrefix + "Margin", 0);
            pureBarcode = ini.GetBool(section, entryNamePrefix + "PureBarcode", false);
            GS1Format = ini.GetBool(section, entryNamePrefix + "GS1Format", false);

            // The font keys use the same prefix as the barcode's own keys.
            font.Get(in ini, section, entryNamePrefix);

            return;
        }


        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            base.Set(ini, section, entryNamePrefix);

            ini.SetString(section, entryNamePrefix + "Contents", contents);
            ini.SetInt(section, entryNamePrefix + "Format", (int)format);
            ini.SetDecimal(section, entryNamePrefix + "Width", width);
            ini.SetDecimal(section, entryNamePrefix + "Hegiht", height);
            ini.SetDecimal(section, entryNamePrefix + "Margin", margin);
            ini.SetBool(section, entryNamePrefix + "PureBarcode", pureBarcode);
            ini.SetBool(section, entryNamePrefix + "GS1Format", GS1Format);

            font.Set(ini, section, entryNamePrefix);

            return;
        }


        /// <summary>
        /// Returns false for null or for a non-barcode argument; the font is compared through its
        /// own Equals.
        /// </summary>
        public override bool Equals(in Tp_WatermarkBase _rhs)
        {
            Tp_BarcodeWatermark rhs = _rhs as Tp_BarcodeWatermark;
            if (rhs != null)
            {
                Tp_WatermarkBase _rhsWmb = rhs;
                return base.Equals(_rhsWmb)
                    && this.contents == rhs.contents
                    && this.format == rhs.format
                    && this.width == rhs.width
                    && this.height == rhs.height
                    && this.margin == rhs.margin
                    && this.pureBarcode == rhs.pureBarcode
                    && this.GS1Format == rhs.GS1Format
                    && this.font.Equals(in rhs.font);
            }

            return false;
        }
    }
}
