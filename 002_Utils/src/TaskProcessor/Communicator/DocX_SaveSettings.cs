using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Word output: a document format that keeps its pages itself, so the image and page options
	/// are not used.
	/// </summary>
	public class DocX_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.DocX;

		public DocX_SaveSettings()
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
