using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// GIF output options: an 8-bit indexed image per page.
	/// </summary>
	public class Gif_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Gif;

		public Gif_SaveSettings()
		{
			PictureFormat = PictureFormat.GIF;
			PixelType = DefPixelType = PixelType.INDEXED_8;

			// Shared options set to null are not used for GIF.
			MinSize = null;
			Ocr = null;
			MultipageType = null;
			SplitMode = null;
			SplitStep = null;
			InsertTo = null;
			CombineFile = null;
		}
	}
}
