/*
 * Holds the TIFF output options: format, pixel type, compression, JPEG parameters, bit layout and
 * file-structure flags. Get and Set run the base reader or writer first, then handle each TIFF key
 * under its property name. Validate replaces any compression that is unknown or does not fit the
 * pixel type. Set_Format_PIL sets the TIFF pixel-type choices, builds the base editor rows, then
 * appends the colour-space, compression and layout rows, each reading its current value from the
 * given IniFile.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Gfx;
using Localization = Utils.Localization;

namespace TaskProcessor.Communicator
{
	public class Tiff_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Tiff;

		/// <summary>
		/// Starts as cmprsAuto, which is not among the values Validate keeps, so Validate always
		/// replaces it.
		/// </summary>
		public TiffCompression Compression { get; set; } = TiffCompression.cmprsAuto;

		#region Compression settings

		public int JpegQuality { get; set; } = 85;
		/// <summary>
		/// Set writes this as eight hex digits, so 0x22212122 is stored as "22212122". The default
		/// equals the "1:1:1" entry of the editor list.
		/// </summary>
		public uint JpegSampling { get; set; } = 0x11111111u;

		/// <summary>
		/// The defaults match the first list entries in the editor: "msb to lsb" for FillOrder (1)
		/// and "as is" for PhotometricMono (0).
		/// </summary>
		public int FillOrder { get; set; } = 0x01;
		public int PhotometricMono { get; set; } = 0x0;
		public int T4Options { get; set; } = 0x0;

		#endregion

		#region TIFFSaveFlags

		public bool IsBigTIFF { get; set; } = false;
		public bool Littleendian { get; set; } = true;
		public bool Tiled { get; set; } = false;
		public bool MultiStrip { get; set; } = true;

		// Compression flags
		public bool LZW_Flate_Predictor { get; set; } = true;

		/// <summary>
		/// The property starts as true, but Get and the editor fall back to false when the key is
		/// missing, so a fresh object and one loaded from an empty section differ.
		/// </summary>
		public bool LeaveSrcColorspaceAsIs { get; set; } = true;
		public bool Dithering { get; set; } = true;
		#endregion 
		
		public Tiff_SaveSettings()
		{
			PictureFormat = PictureFormat.TIFF;
			PixelType = DefPixelType = PixelType.RGB_24;
			FlateCompressionLevel = 70;
			// Multipage is AsIs, splitting is by pages, InsertTo is -1 and the combine file is
			// Combined.tif. MinSize and OCR are set to null.
			MultipageType = Utils.MultipageType.AsIs;
			SplitMode = Utils.SplitMode.ByPages;
			InsertTo = -1;
			DefaultCombineFile = CombineFile = @"Combined.tif";

			MinSize = null;
			Ocr = null;
		}


		public override void Get(IniFile ini, string section)
		{
			base.Get(ini, section);

			Compression = (TiffCompression)ini.GetInt(section, nameof(Compression), (int)TiffCompression.cmprsAuto);
			JpegQuality = ini.GetInt(section, nameof(JpegQuality), 85);
			JpegSampling = ini.GetUInt(section, nameof(JpegSampling), 0x11111111u);
			FillOrder = ini.GetInt(section, nameof(FillOrder), 0x01);
			PhotometricMono = ini.GetInt(section, nameof(PhotometricMono), 0x0);
			T4Options = ini.GetInt(section, nameof(T4Options), 0x0);

			IsBigTIFF = ini.GetBool(section, nameof(IsBigTIFF), false);
			Littleendian = ini.GetBool(section, nameof(Littleendian), true);
			Tiled = ini.GetBool(section, nameof(Tiled), false);
			MultiStrip = ini.GetBool(section, nameof(MultiStrip), true);
			LZW_Flate_Predictor = ini.GetBool(section, nameof(LZW_Flate_Predictor), true);
			LeaveSrcColorspaceAsIs = ini.GetBool(section, nameof(LeaveSrcColorspaceAsIs), false);
			Dithering = ini.GetBool(section, nameof(Dithering), true);
		}


		public override void Set(IniFile ini, string section)
		{
			base.Set(ini, section);

			ini.SetInt(section, nameof(Compression), (int)Compression);
			ini.SetInt(section, nameof(JpegQuality), JpegQuality);
			// format "{0:X8}" pads to eight uppercase hex digits.
			ini.SetUInt(section, nameof(JpegSampling), JpegSampling, format: "{0:X8}");

			ini.SetInt(section, nameof(FillOrder), FillOrder);
			ini.SetInt(section, nameof(PhotometricMono), PhotometricMono);
			ini.SetInt(section, nameof(T4Options), T4Options);

			ini.SetBool(section, nameof(IsBigTIFF), IsBigTIFF);
			ini.SetBool(section, nameof(Littleendian), Littleendian);
			ini.SetBool(section, nameof(Tiled), Tiled);
			ini.SetBool(section, nameof(MultiStrip), MultiStrip);
			ini.SetBool(section, nameof(LZW_Flate_Predictor), LZW_Flate_Predictor);
			ini.SetBool(section, nameof(LeaveSrcColorspaceAsIs), LeaveSrcColorspaceAsIs);
			ini.SetBool(section, nameof(Dithering), Dithering);
		}


		/// <summary>
		/// Overrides the base check and adjusts Compression to fit the pixel type; it never changes
		/// the pixel type.
		/// </summary>
		protected override void Validate()
		{
            bool IsFaxCmprs()
            {
                return (Compression == TiffCompression.cmprsFAX_MH) ||
                        (Compression == TiffCompression.cmprsFAX_T4) ||
                        (Compression == TiffCompression.cmprsFAX_T6);
            }
            bool IsJpgCmprs()
            {
                return (Compression == TiffCompression.cmprsOJPEG) || (Compression == TiffCompression.cmprsJPEG);
            }
			// Only these nine codes are kept as they are. Any other value, including cmprsAuto,
			// becomes FAX_T6 for MONO or AdobeFlate otherwise, and the method returns early
			// because that choice already fits the pixel type.
			switch(Compression)
			{
				case TiffCompression.cmprsNone:
				case TiffCompression.cmprsFAX_MH:
				case TiffCompression.cmprsFAX_T4:
				case TiffCompression.cmprsFAX_T6:
				case TiffCompression.cmprsLZW:
				case TiffCompression.cmprsOJPEG:
				case TiffCompression.cmprsJPEG:
				case TiffCompression.cmprsAdobeFlate:
				case TiffCompression.cmprsFlate:
					break;
				default:
					Compression = PixelType == PixelType.MONO ? TiffCompression.cmprsFAX_T6 : TiffCompression.cmprsAdobeFlate;
					return;
			}

			// Fax codes are kept only for MONO, and JPEG codes only for non-MONO. For example,
			// MONO with cmprsJPEG becomes FAX_T6, and RGB_24 with FAX_T4 becomes AdobeFlate.
			if(PixelType == PixelType.MONO)
			{
				if(IsJpgCmprs())
					Compression = TiffCompression.cmprsFAX_T6;
			}
			else
			{
				if(IsFaxCmprs())
					Compression = TiffCompression.cmprsAdobeFlate;
			}
		}
		
		public override void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			// Same layout as the PNG list, but this one adds CMYK_32 and omits the 2-bit and
			// 16-bit grey and grey-alpha types. Values that overflow int also use unchecked here.
			availPixelTypes = new List<Tuple<string, int>>
			{
				new("64 (True color, RGBA)",			unchecked((int)PixelType.RGBA_64)),
				new("48 (True color, RGB)",				(int)PixelType.RGB_48),
				new("32 (True color, RGBA)",			unchecked((int)PixelType.RGBA_32)),
				new("32 (True color, CMYK)",			(int)PixelType.CMYK_32),
				new("24 (True color, RGB)",				(int)PixelType.RGB_24),				
				new("8 (Indexed)",						(int)PixelType.INDEXED_8),
				new("4 (Indexed)",						(int)PixelType.INDEXED_4),
				new("8 (Grayscale)",					(int)PixelType.GRAY_8),
				new("4 (Grayscale)",					(int)PixelType.GRAY_4),
				new("1 (Mono)",							(int)PixelType.MONO),
			};
			base.Set_Format_PIL(lst, in from, section);
			// The editor falls back to false for this key, as Get does.
			lst.AddBool(null, section, nameof(LeaveSrcColorspaceAsIs), Localization.T._("Keep the color space of the original image as it is (if possible)"),
			from.GetBool(section, nameof(LeaveSrcColorspaceAsIs), false), false);

			// Compression settings
			var cmprs = new List<Tuple<string, int>>
			{
				new("-Default-",			-1),
				new("None",					1),
				new("CCITT RLE (T.4)",		2),
				new("CCITT RLE word aligned", 32771),
				new("CCITT Fax3 (T.4)",		3),
				new("CCITT Fax4 (T.6)",		4),
				new("LZW",					5),
				new("JPEG; rev 6.0",		6),
				new("JPEG; rev 6.0+",		7),
				new("Packbits",				32773),
				new("Flate",				8),
				new("JBIG",					34661)
			};
			// Each list item pairs a label with the integer stored under Compression. The editor's
			// default selection is -1, the "-Default-" item.
			lst.AddListBox(null, section, nameof(Compression), Localization.T._("Compression"), from.GetInt(section, nameof(Compression), -1), -1, cmprs);
			// JPEG quality row: the default is 85, the range is 25 to 100 in steps of 1, and the
			// value is shown as a percentage.
			lst.AddLongUpDown(null, section, nameof(JpegQuality), Localization.T._("JPEG quality"), from.GetInt(section, nameof(JpegQuality), 85), 85, 25, 100, 1, "{0}%");
			var jpgSampling = new List<Tuple<string, int>>
			{
				new("1:1:1 (11:11:11)",		0x11111111),
				new("4:2:2 (22:21:21)",		0x22212122),
				new("4:2:2 (22:21:12)",		0x22211222),
				new("4:2:2 (22:12:21)",		0x22122122),
				new("4:2:2 (22:12:12)",		0x22121222),
				new("4:2:1 (22:21:11)",		0x22211122),
				new("4:2:1 (22:12:11)",		0x22121122),
				new("4:1:2 (22:11:21)",		0x22112122),
				new("4:1:2 (22:11:12)",		0x22111222),
				new("4:4:2 (22:22:21)",		0x22222122),
				new("4:4:2 (22:22:12)",		0x22221222),
				new("4:4:1 (22:22:11)",		0x22221122),
				new("4:1:1 (22:11:11)",		0x22111122),
				new("2:1:1 (21:11:11)",		0x21111121),
				new("2:1:1 (12:11:11)",		0x12111112),
				new("2:2:2 (21:21:21)",		0x21212121)
			};
			// The value is read with GetInt although the property is uint; every listed value, up
			// to 0x22222122, fits in int.
			lst.AddListBox(null, section, nameof(JpegSampling), Localization.T._("JPEG sampling"), from.GetInt(section, nameof(JpegSampling), 0x11111111), 0x11111111, jpgSampling);
			lst.AddListBox(null, section, nameof(FillOrder), Localization.T._("Fill order"), from.GetInt(section, nameof(FillOrder), 0x01), 0x01, new List<Tuple<string, int>>
			{
				new("msb to lsb", 0x01),
				new("lsb tp msb", 0x02)
			});
			lst.AddListBox(null, section, nameof(PhotometricMono), Localization.T._("Photometric mono"), from.GetInt(section, nameof(PhotometricMono), 0x0), 0x0, new List<Tuple<string, int>>
			{
				new("as is", 0x0),
				new("min is black", 0x02),
				new("min is white", 0x01)
			});
			// T4Options is edited as a plain integer with default 0, with no list of choices.
			lst.AddInt(null, section, nameof(T4Options), Localization.T._("T4 options"), from.GetInt(section, nameof(T4Options), 0x0), 0x0);
			lst.AddBool(null, section, nameof(IsBigTIFF), Localization.T._("Is big TIFF"), from.GetBool(section, nameof(IsBigTIFF), false), false);
			lst.AddBool(null, section, nameof(Littleendian), Localization.T._("Little-endian"), from.GetBool(section, nameof(Littleendian), true), true);
			lst.AddBool(null, section, nameof(Tiled), Localization.T._("Tiled"), from.GetBool(section, nameof(Tiled), false), false);
			lst.AddBool(null, section, nameof(MultiStrip), Localization.T._("Multi strip"), from.GetBool(section, nameof(MultiStrip), true), true);
			lst.AddBool(null, section, nameof(LZW_Flate_Predictor), Localization.T._("Use LZW/Flate predictor"), from.GetBool(section, nameof(LZW_Flate_Predictor), true), true);
		}
	}
}
