using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Excel output: a document format that keeps its pages itself, so the image and page options
	/// are not used.
	/// </summary>
	public class XlsX_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.XlsX;

		public XlsX_SaveSettings()
		{
			MinSize = null;
			Ocr = null;
			MultipageType = null;
			SplitMode = null;
			SplitStep = null;
			InsertTo = null;
			CombineFile = null;
			CreateThumbnail = null;
		}
	}
}
