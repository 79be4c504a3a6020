/*
 * Adds a JPEG quality to the shared format options, stored in the same section as the entry
 * JpegQuality. It also limits the colour-depth list to 24-bit colour and 8-bit grayscale.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// JPEG output options: one image per page, a quality, colour or grayscale.
	/// </summary>
	public class Jpeg_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Jpeg;
		public int JpegQuality { get; set; } = GraphicsExtensions.DefaultJpegQuality;

		public Jpeg_SaveSettings()
		{
			PictureFormat = PictureFormat.JPEG;
			PixelType = DefPixelType = PixelType.RGB_24;

			// Shared options set to null are not used for JPEG.
			MinSize = null;
			Ocr = null;
			MultipageType = null;
			SplitMode = null;
			SplitStep = null;
			InsertTo = null;
			CombineFile = null;
		}

		public override void Get(IniFile ini, string section)
		{
			base.Get(ini, section);
			// The fallback is always DefaultJpegQuality, not the current JpegQuality, so a missing
			// entry resets any earlier value.
			JpegQuality = ini.GetInt(section, nameof(JpegQuality), GraphicsExtensions.DefaultJpegQuality);
		}

		public override void Set(IniFile ini, string section)
		{
			base.Set(ini, section);
			ini.SetInt(section, nameof(JpegQuality), JpegQuality);
		}

		public override void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			// This must be set before the base call, which adds the colour-depth row only when
			// availPixelTypes is not null.
			availPixelTypes = new List<Tuple<string, int>>
			{
				new("24 (True color, RGB)", (int)PixelType.RGB_24),
				new("8 (Grayscale)", (int)PixelType.GRAY_8),
			};
			base.Set_Format_PIL(lst, in from, section);
			// The quality row runs from 1 to 100 in steps of 1.
			lst.AddLongUpDown(null, section, nameof(JpegQuality), T._("JPEG quality"), from.GetInt(section, nameof(JpegQuality), GraphicsExtensions.DefaultJpegQuality), GraphicsExtensions.DefaultJpegQuality, 1, 100, 1, "{0}%");
		}
	}
}
