/*
 * Configures PNG output: PNG format, 24-bit RGB as the pixel type and its default, and a Flate
 * level of 70, while the size, OCR, multipage, split, insert, combine and thumbnail options are
 * set to null. INI load and save are left to the base class. Set_Format_PIL sets availPixelTypes
 * to the PNG choices and then builds the rest of the editor through the base method.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Gfx;

namespace TaskProcessor.Communicator
{
	public class Png_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Png;

		public Png_SaveSettings()
		{
			PictureFormat = PictureFormat.PNG;
			PixelType = DefPixelType = PixelType.RGB_24;
			FlateCompressionLevel = 70;

			MinSize = null;
			Ocr = null;
			MultipageType = null;
			SplitMode = null;
			SplitStep = null;
			InsertTo = null;
			CombineFile = null;
			CreateThumbnail = null;
		}

		public override void Get(IniFile ini, string section)
		{
			base.Get(ini, section);
		}

		public override void Set(IniFile ini, string section)
		{
			base.Set(ini, section);
		}

		public override void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			// Labels are paired with PixelType values cast to int. The RGBA_64, RGBA_32, GRAYA_32
			// and GRAYA_16 constants need unchecked because their values do not fit a checked
			// constant conversion to int, so they wrap to different int values.
			availPixelTypes = new List<Tuple<string, int>>
			{
				new("64 (True color, RGBA)",			unchecked((int)PixelType.RGBA_64)),
				new("48 (True color, RGB)",				(int)PixelType.RGB_48),
				new("32 (True color, RGBA)",			unchecked((int)PixelType.RGBA_32)),
				new("24 (True color, RGB)",				(int)PixelType.RGB_24),
				new("8 (Indexed)",						(int)PixelType.INDEXED_8),
				new("4 (Indexed)",						(int)PixelType.INDEXED_4),
				new("2 (Indexed)",						(int)PixelType.INDEXED_2),
				new("1 (Indexed)",						(int)PixelType.INDEXED_1),
				new("32 (Gray Alpha)",					unchecked((int)PixelType.GRAYA_32)),
				new("16 (Gray Alpha)",					unchecked((int)PixelType.GRAYA_16)),
				new("16 (Grayscale)",					(int)PixelType.GRAY_16),
				new("8 (Grayscale)",					(int)PixelType.GRAY_8),
				new("4 (Grayscale)",					(int)PixelType.GRAY_4),
				new("2 (Grayscale)",					(int)PixelType.GRAY_2),
				new("1 (Mono)",							(int)PixelType.MONO),
			};
			base.Set_Format_PIL(lst, in from, section);
		}		
	}
}
