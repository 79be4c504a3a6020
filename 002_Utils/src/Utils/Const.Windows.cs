/*
 * Holds shared constants and builds a minimal one-page blank PDF in memory. GetBlankPDF converts
 * the page size from inches with Measurement at 72 per inch and writes the catalog, page tree and
 * page objects as bytes. It records each object's byte offset for the cross-reference table.
 * BlankA4_PDF builds the A4 version on first read and caches it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Utils {
	public static class Const {
		public const int DefaultLeaksLimitMb = 512;
		public const int DefaultRestartAfterJobs = 4096;
		public const int MaxWidthHeight = -3;
		public const string AllPages = "all";
		public const string DefaultWorksheet = "*default*";
		public const string AllWorksheets = "*all*";
		public const string Macro_SrcPwdSign = "{*SrcPwd}";
		public const string Macro_SrcFileNameTemplate = "{*SrcFileName}.{*SrcFileExt}";
		public const string Macro_OutFileNameTemplate = "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}";
		public const int InsertTo_Begin = 0;
		public const int InsertTo_End = -1;
		public static byte[] BlankA4_PDF { get { return _blankA4_PDF ?? (_blankA4_PDF = GetBlankPDF(8.27m, 11.69m)); } }
		static byte[] _blankA4_PDF = null;
		public const string TargetFramework = ".NET 4.5";

		public static byte[] GetBlankPDF(decimal inchX = 8.27m, decimal inchY = 11.69m /*A4*/) {
			// With A4 widths, 8.27 in gives 595.44, plus 0.5 truncates to 595; 11.69 in gives
			// 841.68, rounded to 842.
			int x = (int)(Measurement.ConvertValue(72, Measurement.LengthUnit.Inch, inchX, Measurement.LengthUnit.Pixel) + 0.5m);
			int y = (int)(Measurement.ConvertValue(72, Measurement.LengthUnit.Inch, inchY, Measurement.LengthUnit.Pixel) + 0.5m);
			string mb = $"{x} {y}".Replace(',', '.');  // MediaBox point


			var pdf = new List<byte>();
			// Each char is cast straight to a byte, so only ASCII text survives intact.
			Action<string> AddBytes = str => { foreach (var chr in str) pdf.Add((byte)chr); };
			AddBytes("%PDF-1.1\n");

			// Offsets taken before each object are written into the xref entries below.
			int a_pos = pdf.Count;
			AddBytes("1 0 obj\n");
			AddBytes("<</Pages 2 0 R/Type/Catalog>>\n");
			AddBytes("endobj\n");
			int b_pos = pdf.Count;
			AddBytes("2 0 obj\n");
			AddBytes("<</Kids [3 0 R]/Count 1/Type/Pages>>\n");
			AddBytes("endobj\n");
			int c_pos = pdf.Count;
			AddBytes("3 0 obj\n");
			AddBytes("<</Parent 2 0 R/MediaBox [0 0 " + mb + "]/Type/Page>>\n");
			AddBytes("endobj\n");
			int d_pos = pdf.Count;
			AddBytes("xref\n");
			// Four entries: the mandatory free entry 0, then objects 1 to 3, each line exactly 20
			// bytes.
			AddBytes("0 4\n");
			AddBytes("0000000000 65535 f \n");
			AddBytes($"{a_pos:D10} 00000 n \n");
			AddBytes($"{b_pos:D10} 00000 n \n");
			AddBytes($"{c_pos:D10} 00000 n \n");
			AddBytes("trailer\n");
			AddBytes("<</Root 1 0 R/Size 4>>\n");
			AddBytes("startxref\n");
			// Points to the byte offset of the xref keyword.
			AddBytes($"{d_pos}\n");
			AddBytes("%%EOF");
			return pdf.ToArray();
		}
	}
}
