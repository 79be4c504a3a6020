/*
 * Configures BMP output: the picture format is fixed to BMP, 24-bit RGB is both the pixel type and
 * its default, and the Flate level, size, OCR, multipage, split, insert, combine and thumbnail
 * options are set to null. INI load and save are left entirely to the base class.
 */
using Utils;
using Utils.Gfx;

namespace TaskProcessor.Communicator
{
	public class Bmp_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Bmp;

		public Bmp_SaveSettings()
		{
			PictureFormat = PictureFormat.BMP;
			PixelType = DefPixelType = PixelType.RGB_24;
			FlateCompressionLevel = null;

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
	}
}
