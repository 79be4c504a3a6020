/*
 * Builds the display names that settings lists use for option enum values. Each GetNameOf_ method
 * maps every case it knows to an English text passed through T._, so the active catalog translates
 * it. Any other value falls back to its enum identifier. NamesOf turns such a method into (name,
 * number) pairs for a list. The position lists pair names with Position values instead. The
 * GetNameOf_NL_ methods return the identifier and never call T._.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utils.Gfx;
using Utils.Localization;

namespace Utils
{
	/// <summary>
	/// The names the settings lists show for the values of the option enums, translated through
	/// T._. The GetNameOf_NL_ forms name options of the Office programs and stay untranslated.
	/// </summary>
	public static class LocalizedEnums
	{
		/// <summary>(name, number) for every value of T, in declaration order.</summary>
		public static List<Tuple<string, int>> NamesOf<T>(Func<T, string> getName) where T : struct, Enum
		{
			// getName is called once per value returned by Enum.GetValues. Convert.ToInt32 throws
			// OverflowException for an enum whose values do not fit in an int.
			return Enum.GetValues(typeof(T)).Cast<T>().Select(v => new Tuple<string, int>(getName(v), Convert.ToInt32(v))).ToList();
		}

		/// <summary>
		/// The number is the Position value's own integer. Choosing "Left" stores whatever
		/// Position.sub converts to, not an index into the list.
		/// </summary>
		public static List<Tuple<string, int>> GetNamesOf_HorizontalPosition()
		{
			return GetNamesOf_HorizontalPosition_T().Select(x => new Tuple<string, int>(x.Item1, (int)x.Item2)).ToList();
		}

		public static List<Tuple<string, int>> GetNamesOf_VerticalPosition()
		{
			return GetNamesOf_VerticalPosition_T().Select(x => new Tuple<string, int>(x.Item1, (int)x.Item2)).ToList();
		}

		/// <summary>
		/// The horizontal and vertical lists share Position values: sub stands for Left and Top,
		/// and super for Right and Bottom. One stored number therefore reads correctly on either
		/// axis.
		/// </summary>
		public static List<Tuple<string, Position>> GetNamesOf_HorizontalPosition_T()
		{
			return new List<Tuple<string, Position>> { new(T._("Left"), Position.sub), new(T._("Center"), Position.center), new(T._("Right"), Position.super) };
		}

		public static List<Tuple<string, Position>> GetNamesOf_VerticalPosition_T()
		{
			return new List<Tuple<string, Position>> { new(T._("Top"), Position.sub), new(T._("Center"), Position.center), new(T._("Bottom"), Position.super) };
		}

		public static string GetNameOf_SourceTrayId(SourceTrayId v)
		{
			switch (v)
			{
				// Several enums show "As in printer". T._ is called with an empty context, so one
				// catalog entry translates all of them alike.
				case SourceTrayId.AsInPrinter: return T._("As in printer");
				case SourceTrayId.PageSizeBased: return T._("Based on page size");
				case SourceTrayId.AsInDocument: return T._("As in document");
			}
			// A value with no case here shows untranslated. An undefined number such as
			// (SourceTrayId)99 prints as "99", and a named member without a case prints its
			// identifier.
			return v.ToString();
		}

		public static string GetNameOf_PaperSizeId(PaperSizeId v)
		{
			switch (v)
			{
				case PaperSizeId.AsInPrinter: return T._("As in printer");
				case PaperSizeId.PageSizeBased: return T._("Based on page size");
			}
			return v.ToString();
		}

		public static string GetNameOf_ScaleMode(ScaleMode v)
		{
			switch (v)
			{
				case ScaleMode.Shrink: return T._("Shrink to fit");
				case ScaleMode.Fit: return T._("Fit to page");
				case ScaleMode.AsIs: return T._("Actual size");
				case ScaleMode.Fill: return T._("Fill page");
				case ScaleMode.Booklet: return T._("Booklet");
				case ScaleMode.ZoomLevel: return T._("Zoom level");
				// FitAllColumnsOnOnePage is one of the values this list offers. Any ScaleMode
				// member missing from the switch appears in English under its identifier.
				case ScaleMode.FitAllColumnsOnOnePage: return T._("Fit all columns on one page");
			}
			return v.ToString();
		}

		public static string GetNameOf_PrinterColorMode(PrinterColorMode v)
		{
			switch (v)
			{
				case PrinterColorMode.Grayscale: return T._("Grayscale");
				case PrinterColorMode.Color: return T._("Color");
				case PrinterColorMode.PrinterDefault: return T._("As in printer");
			}
			return v.ToString();
		}

		public static string GetNameOf_PageOrientation(PageOrientation v)
		{
			switch (v)
			{
				case PageOrientation.Portrait: return T._("Portrait");
				case PageOrientation.Landscape: return T._("Landscape");
				case PageOrientation.AsInDocument: return T._("As in document");
				case PageOrientation.AsInPrinter: return T._("As in printer");
			}
			return v.ToString();
		}

		public static string GetNameOf_ExistingFileMode(ExistingFileMode v)
		{
			switch (v)
			{
				case ExistingFileMode.CreateNewFile: return T._("Create new file");
				case ExistingFileMode.Overwrite: return T._("Overwrite");
				case ExistingFileMode.Skip: return T._("Skip");
			}
			return v.ToString();
		}

		public static string GetNameOf_TreatAttachments(TreatAttachments v)
		{
			switch (v)
			{
				case TreatAttachments.Ignore: return T._("Ignore");
				case TreatAttachments.Separate: return T._("Convert to separate files");
				case TreatAttachments.Combine: return T._("Combine with the main document");
				case TreatAttachments.ConvertOnlyAttachments: return T._("Convert only attachments");
				// This is the only TreatAttachments text that states an order. Plain Combine uses
				// the text "Combine with the main document".
				case TreatAttachments.Combine_BeforeMainDocument: return T._("Combine, before the main document");
			}
			return v.ToString();
		}

		public static string GetNameOf_SortAttachments(SortAttachments v)
		{
			switch (v)
			{
				case SortAttachments.Unsorted: return T._("Unsorted");
				case SortAttachments.Name: return T._("By name");
				case SortAttachments.Type: return T._("By type");
				case SortAttachments.Size: return T._("By size");
				case SortAttachments.Date: return T._("By date");
				case SortAttachments.NameDescending: return T._("By name, descending");
				case SortAttachments.TypeDescending: return T._("By type, descending");
				case SortAttachments.SizeDescending: return T._("By size, descending");
				case SortAttachments.DateDescending: return T._("By date, descending");
			}
			return v.ToString();
		}

		public static string GetNameOf_ReversePrintOrderMode(ReversePrintOrderMode v)
		{
			switch (v)
			{
				case ReversePrintOrderMode.Direct: return T._("Direct");
				case ReversePrintOrderMode.Reverse: return T._("Reverse");
				// Only this value names duplex. The other two values differ just by direction.
				case ReversePrintOrderMode.ReverseDuplexSpecial: return T._("Reverse, duplex");
			}
			return v.ToString();
		}

		public static string GetNameOf_PrinterResolution(PrinterResolution v)
		{
			switch (v)
			{
				case PrinterResolution.Draft: return T._("Draft");
				case PrinterResolution.Low: return T._("Low");
				case PrinterResolution.Medium: return T._("Medium");
				case PrinterResolution.High: return T._("High");
				case PrinterResolution.PrinterDefault: return T._("As in printer");
			}
			return v.ToString();
		}

		public static string GetNameOf_PrintAttachments(PrintAttachments v)
		{
			switch (v)
			{
				case PrintAttachments.AfterMainDocument: return T._("After the main document");
				case PrintAttachments.BeforeMainDocument: return T._("Before the main document");
				case PrintAttachments.AttachmentsOnly: return T._("Attachments only");
				case PrintAttachments.DoNotPrint: return T._("Do not print");
				case PrintAttachments.PrintTemplate: return T._("As template");
			}
			return v.ToString();
		}

		public static string GetNameOf_DuplexMode(DuplexMode v)
		{
			switch (v)
			{
				case DuplexMode.PrinterDefault: return T._("As in printer");
				case DuplexMode.Simplex: return T._("Simplex");
				case DuplexMode.Vertical: return T._("Duplex, long edge");
				case DuplexMode.Horizontal: return T._("Duplex, short edge");
			}
			return v.ToString();
		}

		public static string GetNameOf_CoverPageMode(CoverPageMode v)
		{
			switch (v)
			{
				// The two texts tell apart one cover page per document, covering all its copies,
				// from one cover page for each copy.
				case CoverPageMode.AddCoverPagesPerDocument: return T._("Per document with all its copies");
				case CoverPageMode.AddCoverPagesPerCopy: return T._("Per copy");
			}
			return v.ToString();
		}

		public static string GetNameOf_ColorProfileAction(ColorProfileAction v)
		{
			switch (v)
			{
				// Of the four texts, only IgnoreProfile names sRGB.
				case ColorProfileAction.IgnoreProfile: return T._("Ignore the profile (sRGB)");
				case ColorProfileAction.ApplyEmbeddedProfile: return T._("Apply the embedded profile");
				case ColorProfileAction.ApplyExternalProfile: return T._("Apply an external profile");
				case ColorProfileAction.ApplyEmbeddedProfileNonRGBOnly: return T._("Apply the embedded profile to non-RGB images only");
			}
			return v.ToString();
		}

		public static string GetNameOf_CollationMode(CollationMode v)
		{
			switch (v)
			{
				case CollationMode.Uncollated: return T._("Uncollated");
				case CollationMode.CollatePages: return T._("Collate pages");
				case CollationMode.CollateDocuments: return T._("Collate documents");
			}
			return v.ToString();
		}

		/// <summary>
		/// Unlike the other methods, this one is an extension method, so a unit can be named as
		/// unit.GetNameOf_MeasurementUnit().
		/// </summary>
		public static string GetNameOf_MeasurementUnit(this Measurement.LengthUnit v)
		{
			switch (v)
			{
				case Measurement.LengthUnit.Pixel: return T._("Pixels");
				case Measurement.LengthUnit.Percent: return T._("Percent");
				case Measurement.LengthUnit.Inch: return T._("Inches");
				case Measurement.LengthUnit.Millimetre: return T._("Millimeters");
				case Measurement.LengthUnit.Centimetre: return T._("Centimeters");
				// Two units both measure points. The parenthesised sizes, 1/72 in and 1/100 in,
				// keep the two entries distinct in a list.
				case Measurement.LengthUnit.Point72: return T._("Points (1/72 in)");
				case Measurement.LengthUnit.Pica: return T._("Picas");
				case Measurement.LengthUnit.Point100: return T._("Points (1/100 in)");
			}
			return v.ToString();
		}

		/// <summary>
		/// These return the identifier as it is, so changing the language or T.Enabled never
		/// changes what they show.
		/// </summary>
		public static string GetNameOf_NL_HtmlToPdfAutoFitMode(HtmlToPdfAutoFitMode v) => v.ToString();
		public static string GetNameOf_NL_XlsPrintCommentsLocation(XlsPrintCommentsLocation v) => v.ToString();
		public static string GetNameOf_NL_PptPrintOutputType(PptPrintOutputType v) => v.ToString();
		public static string GetNameOf_NL_DOCMarkupMode(DOCMarkupMode v) => v.ToString();
		public static string GetNameOf_NL_DOCExportCreateBookmarks(DOCExportCreateBookmarks v) => v.ToString();
	}
}
