namespace Utils
{
	// The option lists of the conversion and print settings that no file defines. Their numbers
	// go into the job INI that the engine reads; where the engine's ITaskProc names the same
	// option, its numbers are used.

	public enum FitMode { None_or_Stretch = 0, FitInSize, FillInSize, FitWidth, FitHeight, Thumbnail }

	/// <summary>Same numbers as Position: -1 left/top, 0 centre, 1 right/bottom.</summary>
	public enum FitAlignment { Left_Top = -1, Center = 0, Right_Bottom = 1 }

	public enum PrintAttachments { AfterMainDocument = 0, BeforeMainDocument, AttachmentsOnly, DoNotPrint, PrintTemplate }

	public enum HtmlToPdfAutoFitMode { None = 0, ShrinkToFit = 1, ScaleToFit = 2 }

	public enum CoverPageType { Cover = 0, EndCover, AttachmentCover, AttachmentEndCover, AllAttachments, FolderCover }

	/// <summary>Cover pages once around a document and all its copies, or around each copy.</summary>
	public enum CoverPageMode { AddCoverPagesPerDocument = 0, AddCoverPagesPerCopy = 1 }

	public enum AutoRotation { None = 0, Clockwise = 1, CounterClockwise = 2 }

	/// <summary>The GDI LOGFONT character sets.</summary>
	public enum CharacterSet : byte
	{
		ANSI_CHARSET = 0, DEFAULT_CHARSET = 1, SYMBOL_CHARSET = 2, MAC_CHARSET = 77, SHIFTJIS_CHARSET = 128, HANGUL_CHARSET = 129,
		JOHAB_CHARSET = 130, GB2312_CHARSET = 134, CHINESEBIG5_CHARSET = 136, GREEK_CHARSET = 161, TURKISH_CHARSET = 162,
		VIETNAMESE_CHARSET = 163, HEBREW_CHARSET = 177, ARABIC_CHARSET = 178, BALTIC_CHARSET = 186, RUSSIAN_CHARSET = 204,
		THAI_CHARSET = 222, EASTEUROPE_CHARSET = 238, OEM_CHARSET = 255
	}

	/// <summary>PowerPoint's PpPrintOutputType.</summary>
	public enum PptPrintOutputType
	{
		ppPrintOutputSlides = 1, ppPrintOutputTwoSlideHandouts = 2, ppPrintOutputThreeSlideHandouts = 3, ppPrintOutputSixSlideHandouts = 4,
		ppPrintOutputNotesPages = 5, ppPrintOutputOutline = 6, ppPrintOutputBuildSlides = 7, ppPrintOutputFourSlideHandouts = 8,
		ppPrintOutputNineSlideHandouts = 9, ppPrintOutputOneSlideHandouts = 10
	}

	public enum DOCMarkupMode { AsIs = -1, wdBalloonRevisions = 0, wdInLineRevisions = 1, wdMixedRevisions = 2 }

	public enum DOCExportCreateBookmarks { ExportCreateNoBookmarks = 0, ExportCreateHeadingBookmarks = 1, ExportCreateWordBookmarks = 2 }

	/// <summary>Single formats are powers of two, as in the engine's EBarcodeFormat.</summary>
	public enum BarcodeFormat
	{
		AZTEC = 1, CODABAR = 2, CODE_39 = 4, CODE_93 = 8, CODE_128 = 16, DATA_MATRIX = 32, EAN_8 = 64, EAN_13 = 128, ITF = 256,
		MAXICODE = 512, PDF_417 = 1024, QR_CODE = 2048, RSS_14 = 4096, RSS_EXPANDED = 8192, UPC_A = 16384, UPC_E = 32768
	}

	public enum CorruptFileAction { Skip = 0, TryToProcess = 1 }

	/// <summary>What to do when the output file exists (the engine's ExistingFileActions).</summary>
	public enum ExistingFileMode { CreateNewFile = 0, Overwrite = 1, Skip = 2 }

	/// <summary>GDI font weights.</summary>
	public static class FW
	{
		public const int NORMAL = 400;
		public const int BOLD = 700;
		public const int EXTRABOLD = 800;
	}
}
