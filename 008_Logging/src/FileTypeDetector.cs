/*
 * Maps file formats, identified by CommandId, to extensions, display names and content signatures,
 * and detects a file's format from its extension or from its first bytes. A static table of
 * FormatDefinition rows is copied, in order, into a per-instance list of FormatEntry objects the
 * first time a lookup runs. Each detection method walks that list and returns the first entry that
 * matches, so table order settles ties. Content detection reads the first 256 bytes and tries byte
 * or text signatures, or runs a stream matcher such as the HEIF box check built on FourCc and the
 * stream helpers. Static predicates sort formats into archive, mail, document, image and other
 * groups for callers.
 */
namespace Logging
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    /// <summary>
    /// Each instance builds its own entry list on first use. The definition table is static and
    /// shared, and the static helpers below need no instance.
    /// </summary>
    public class FileTypeDetector
    {
        /// <summary>
        /// One row of the static format table: a format id, a semicolon-separated extension list
        /// whose first item is the primary extension, a display name, and at most one way to
        /// recognise content, either byte signatures, text signatures or a stream matcher.
        /// </summary>
        public class FormatDefinition
        {
            public CommandId Format;
            /// <summary>
            /// Semicolon-separated, lowercase and without dots, e.g. "tif;tiff;dng". FormatEntry
            /// and GetPrimaryExtensions split it later.
            /// </summary>
            public string Extensions;
            public string Name;
            /// <summary>
            /// Null when the row has no signature or its signatures are kept as text. Each array is
            /// compared against the start of a file header.
            /// </summary>
            public List<byte[]> ByteSignatures;
            /// <summary>
            /// Set only when the row is built with asText true, and no row in the table does so.
            /// </summary>
            public List<string> TextSignatures;
            /// <summary>
            /// Set only by the second constructor. Content detection passes it the open file
            /// instead of the 256-byte header.
            /// </summary>
            public Func<FileStream, bool> StreamMatcher;
            /// <summary>
            /// Splitting on ';' lets one row carry several alternatives, so "II*\0;MM\0*" yields
            /// two four-char signatures.
            /// </summary>
            public FormatDefinition(CommandId format, string extensions, string name, string signatures = "", bool asText = false)
            {
                this.Format = format;
                Extensions = extensions;
                Name = name;
                // Empty parts are dropped, so a definition with no signature gets none at all and
                // is matched by extension only.
                List<string> parts = signatures.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
                // Returning here leaves ByteSignatures and TextSignatures both null, which
                // MatchesHeader treats as having no signature.
                if (CollectionExtensions.IsEmpty<string>(parts))
                {
                    return;
                }
                // Text signatures stay strings and are later compared, as patterns, with the UTF-8
                // decoding of the header.
                if (asText)
                {
                    this.TextSignatures = parts;
                    return;
                }
                ByteSignatures = new List<byte[]>();
                foreach (var part in parts)
                {
                    // Each char becomes one byte through a cast that keeps its low eight bits in
                    // the default unchecked context, so a signature must be written one char per
                    // file byte; "%PDF-" yields five bytes.
                    var bytes = new byte[part.Length];
                    ByteSignatures.Add(bytes);
                    for (int i = 0; i < part.Length; i++)
                    {
                        bytes[i] = (byte)part[i];
                    }
                }
            }
            /// <summary>
            /// Used by the HEIF row, whose check parses a box with MatchesHeif instead of comparing
            /// a fixed prefix. Both signature lists stay null.
            /// </summary>
            public FormatDefinition(CommandId format, string extensions, string name, Func<FileStream, bool> matcher)
            {
                this.Format = format;
                Extensions = extensions;
                Name = name;
                this.StreamMatcher = matcher;
            }
        }
        /// <summary>
        /// Order matters: extension and content detection return the first row that matches, so an
        /// earlier row wins any overlap. Rows without a signature or matcher can only be found by
        /// extension.
        /// </summary>
        private static FormatDefinition[] Definitions = new FormatDefinition[]
        {
            new FormatDefinition(CommandId.Document_Doc, "doc;dot", "Microsoft Office Word DOC", "", false),
            new FormatDefinition(CommandId.Document_Docx, "docx;dotx;docm", "Microsoft Office Word DOCX", "", false),
            new FormatDefinition(CommandId.Document_Xls, "xls;xlt", "Microsoft Office Excel XLS", "", false),
            new FormatDefinition(CommandId.Document_Xlsx, "xlsx;xlsb;xlsm;xltx;xltm", "Microsoft Office Excel XLSX", "", false),
            new FormatDefinition(CommandId.Document_Ppt, "ppt;pps", "Microsoft Office Power Point PPT", "", false),
            new FormatDefinition(CommandId.Document_Pptx, "pptx;ppsx;pptm", "Microsoft Office Power Point PPTX", "", false),
            new FormatDefinition(CommandId.Document_Vsd, "vsd", "Microsoft Office Visio VSD", "", false),
            new FormatDefinition(CommandId.Document_Vsdx, "vsdx;vsdm", "Microsoft Office Visio VSDX", "", false),
            new FormatDefinition(CommandId.Document_Pub, "pub", "Microsoft Office Publisher PUB", "", false),
            new FormatDefinition(CommandId.Document_Msg, "msg", "Microsoft Office Outlook MSG", "", false),
            new FormatDefinition(CommandId.Document_Eml, "eml", "Microsoft Office Outlook Express EML", "", false),
            new FormatDefinition(CommandId.Document_Emlx, "emlx", "Apple Email macOS format", "", false),
            new FormatDefinition(CommandId.Document_Ics, "ics", "Microsoft Outlook iCalendar", "", false),
            new FormatDefinition(CommandId.Document_One, "one", "Microsoft OneNote Document", "", false),
            new FormatDefinition(CommandId.Document_Mpp, "mpp", "Microsoft Project Document", "", false),
            new FormatDefinition(CommandId.Document_Odt, "odt", "Open Office ODT", "", false),
            new FormatDefinition(CommandId.Document_Ods, "ods", "Open Office ODS", "", false),
            new FormatDefinition(CommandId.Document_Odp, "odp", "Open Office ODP", "", false),
            new FormatDefinition(CommandId.Document_Odg, "odg", "Open Office ODG", "", false),
            new FormatDefinition(CommandId.Document_Odf, "odf", "Open Office ODF", "", false),
            new FormatDefinition(CommandId.Document_Xps, "xps", "Xps", "", false),
            new FormatDefinition(CommandId.Document_Openxps, "oxps", "OXps", "", false),
            new FormatDefinition(CommandId.Document_Pdf, "pdf", "Portable Document Format", "%PDF-", false),
            new FormatDefinition(CommandId.Document_Html, "htm;html", "Html Document", "", false),
            new FormatDefinition(CommandId.Document_Mht, "mht;mhtml", "Mhtml Document", "", false),
            new FormatDefinition(CommandId.Document_Rtf, "rtf", "Rich Text Format", "{\\rtf", false),
            new FormatDefinition(CommandId.Document_Wpd, "wpd", "Word Perfect Document", "ÿWPC", false),
            new FormatDefinition(CommandId.Document_Txt, "txt;text", "Text file", "", false),
            new FormatDefinition(CommandId.Document_Csv, "csv", "Comma-Separated Values", "", false),
            new FormatDefinition(CommandId.Document_Epub, "epub", "E-book file format", "", false),
            new FormatDefinition(CommandId.Document_Dwg, "dwg", "Autodesk AutoCAD DWG", "", false),
            new FormatDefinition(CommandId.Document_Dxf, "dxf", "Autodesk AutoCAD DXF", "", false),
            new FormatDefinition(CommandId.Document_Eprt, "eprt", "Solid Works EPRT", "", false),
            new FormatDefinition(CommandId.Document_Eprtx, "eprtx", "Solid Works EPRTX", "", false),
            new FormatDefinition(CommandId.Document_Easm, "easm", "Solid Works EASM", "", false),
            new FormatDefinition(CommandId.Document_Easmx, "easmx", "Solid Works EASMX", "", false),
            new FormatDefinition(CommandId.Document_Edrw, "edrw", "Solid Works EDRW", "", false),
            new FormatDefinition(CommandId.Document_Edrwx, "edrwx", "Solid Works EDRWX", "", false),
            new FormatDefinition(CommandId.Document_Sldprt, "sldprt", "Solid Works SLDPRT", "", false),
            new FormatDefinition(CommandId.Document_Sldasm, "sldasm", "Solid Works SLDASM", "", false),
            new FormatDefinition(CommandId.Document_Slddrw, "slddrw", "Solid Works SLDDRW", "", false),
            new FormatDefinition(CommandId.Document_Prtdot, "prtdot", "Solid Works PRTDOT", "", false),
            new FormatDefinition(CommandId.Document_Asmdot, "asmdot", "Solid Works ASMDOT", "", false),
            new FormatDefinition(CommandId.Document_Drwdot, "drwdot", "Solid Works DRWDOT", "", false),
            new FormatDefinition(CommandId.Document_3dxml, "3dxml", "Solid Works 3DXML", "", false),
            new FormatDefinition(CommandId.Document_Stl, "stl", "Solid Works STL", "", false),
            new FormatDefinition(CommandId.Document_Cals, "cals", "Solid Works CALS", "", false),
            new FormatDefinition(CommandId.Document_Prt, "prt", "Solid Works PRT", "", false),
            new FormatDefinition(CommandId.Document_Xpr, "xpr", "Solid Works XPR", "", false),
            new FormatDefinition(CommandId.Document_Asm, "asm", "Solid Works ASM", "", false),
            new FormatDefinition(CommandId.Document_Xas, "xas", "Solid Works XAS", "", false),
            new FormatDefinition(CommandId.Document_Step, "stp;step", "Solid Works STEP", "", false),
            new FormatDefinition(CommandId.Document_Idw, "idw", "Autodesk Inventor IDW", "", false),
            new FormatDefinition(CommandId.Document_Ipt, "ipt", "Autodesk Inventor IPT", "", false),
            new FormatDefinition(CommandId.Document_Iam, "iam", "Autodesk Inventor IAM", "", false),
            new FormatDefinition(CommandId.Document_Ipn, "ipn", "Autodesk Inventor IPN", "", false),
            new FormatDefinition(CommandId.Document_Svg, "svg", "Scalable Vector Graphic", "", false),
            new FormatDefinition(CommandId.Document_Svgz, "svgz", "Scalable Vector Graphic zipped", "", false),

            new FormatDefinition(CommandId.Picture_Jpeg,    "jpg;jpeg;jls", "Jpeg Image",   "ÿØ", false),
            new FormatDefinition(CommandId.Picture_Tiff,    "tif;tiff;dng", "Tiff Image",   "II*\0;MM\0*", false),
            new FormatDefinition(CommandId.Picture_Png,     "png",         "Png Image",     "\u0089PNG\r\n\u001A\n", false),
            new FormatDefinition(CommandId.Picture_Gif,     "gif",         "Gif Image",     "GIF8", false),
            new FormatDefinition(CommandId.Picture_Bmp,     "bmp",         "Bmp Image",     "BM", false),
            new FormatDefinition(CommandId.Picture_Heif,    "heif;heic",   "High Efficiency Image File", MatchesHeif),
            new FormatDefinition(CommandId.Picture_Dcx,     "dcx",         "Dcx Image",     "±hÞ:", false),
            new FormatDefinition(CommandId.Picture_Pcx,     "pcx",         "Pcx Image",     "", false),
            new FormatDefinition(CommandId.Picture_Tga,     "tga",         "Tga Image",     "", false),
            new FormatDefinition(CommandId.Picture_Psd,     "psd",         "Psd Image",     "8BPS", false),
            new FormatDefinition(CommandId.Picture_Jbig,    "jbg;jbig",    "Jbig Image",    "", false),
            new FormatDefinition(CommandId.Picture_Dicom,   "dcm;dic",     "Dicom Image",   "", false),
            new FormatDefinition(CommandId.Picture_Cals,    "cal",         "Cals raster",   "", false),
            new FormatDefinition(CommandId.Vector_Wmf,      "wmf;emf",     "Wmf/Emf Image", "", false),
            new FormatDefinition(CommandId.Vector_Snp,      "snp",         "Ms Access SNAP Image", "", false),
            new FormatDefinition(CommandId.Vector_Pcl,      "pcl;plt",     "Printer Command Language", "", false),
            new FormatDefinition(CommandId.Vector_Prn,      "prn",         "Raw print file","", false),
            new FormatDefinition(CommandId.Document_Xml,    "xml",         "Xml", "", false),
            new FormatDefinition(CommandId.Vector_Ps,       "ps;eps",      "Post Script", "", false),
            new FormatDefinition(CommandId.Vector_Cgm,      "cgm",         "Computer Graphics Metafile", "", false),
            new FormatDefinition(CommandId.Vector_Dwf,      "dwf",         "DesignReview", "", false),
            new FormatDefinition(CommandId.Vector_Dwfx,     "dwfx",        "DesignReview", "", false),
            new FormatDefinition(CommandId.Vector_Cdr,      "cdr",         "CorelDRAW", "", false),
            new FormatDefinition(CommandId.Vector_Swf,      "swf",         "Small Web Format", "", false),
            new FormatDefinition(CommandId.Vector_Hpgl,     "hpgl",        "Hewlett-Packard Graphics Language", "", false),
            new FormatDefinition(CommandId.Vector_Zpl,      "zpl",         "Zebra Print file", "", false),
            new FormatDefinition(CommandId.Vector_Epl,      "epl",         "Eltron Print Language", "", false),
            new FormatDefinition(CommandId.Vector_Mcdx,     "mcdx",        "MathCAD Prime", "", false),
            new FormatDefinition(CommandId.Vector_Mctx,     "mctx",        "MathCAD Prime", "", false),
            new FormatDefinition(CommandId.Vector_Xmcd,     "xmcd;xmcdz",  "MathCAD", "", false),
            new FormatDefinition(CommandId.Vector_Dft,      "dft",         "Solid Edge", "", false),
            new FormatDefinition(CommandId.Mail_Pst,        "pst",         "Microsoft Outlook", "", false),
            new FormatDefinition(CommandId.Mail_Ost,        "ost",         "Microsoft Outlook", "", false),
            new FormatDefinition(CommandId.Document_Indd,   "indd;indp;idap;indt;indl;inx;idml;qxd;qxt;indb;joboptions", "Adobe InDesign", "", false),
            new FormatDefinition(CommandId.Vector_Cdw,      "cdw",         "KOMPAS-3D", "", false),
            new FormatDefinition(CommandId.Vector_Spw,      "spw",         "KOMPAS-3D", "", false),
            new FormatDefinition(CommandId.Vector_Kdw,      "kdw",         "KOMPAS-3D", "", false),
            new FormatDefinition(CommandId.Vector_Vcf,      "vcf",         "Virtual Card Format", "", false),
            new FormatDefinition(CommandId.Compressed_Zip,  "zip",        "Zip",   "", false),
            new FormatDefinition(CommandId.Compressed_Rar,  "rar",        "Rar",   "Rar!", false),
            new FormatDefinition(CommandId.Compressed_7z,   "7z",         "7zip",  "7z¼¯'\u001c", false),
            new FormatDefinition(CommandId.Compressed_Tar,  "tar",        "Tar",   "", false),
            new FormatDefinition(CommandId.Compressed_Gz,   "gz",         "GZip",  "", false),
            new FormatDefinition(CommandId.Encrypted_P7m,   "p7m",        "P7m Encrypted Message", "", false)
        };
        /// <summary>
        /// Empty until BuildEntries runs. Every public instance lookup checks Count and builds the
        /// list when it is empty.
        /// </summary>
        private List<FormatEntry> entries = new List<FormatEntry>();
        /// <summary>
        /// Packs four chars into a uint with the first char in the lowest byte.
        /// FourCc('f','t','y','p') therefore equals what TryReadUInt32 returns for the bytes "ftyp"
        /// on a little-endian machine. Chars are not masked, so each must fit in a byte or it
        /// spills into the next one.
        /// </summary>
        internal static uint FourCc(char first, char second, char third, char fourth)
        {
            return first | (uint)second << 8 | (uint)third << 16 | (uint)fourth << 24;
        }
        /// <summary>
        /// Accepts a stream that starts with an ISO base media box of type ftyp listing a
        /// HEIF-family brand. The caller sets Position to 0 first, and any exception yields false.
        /// </summary>
        private static bool MatchesHeif(FileStream stream)
        {
            try
            {
                // The smallest box read here has a 4-byte size, a 4-byte type and one 4-byte
                // brand, 12 bytes in all.
                if (stream.Length - stream.Position < 12L)
                {
                    return false;
                }
                uint boxSize = 0u;
                stream.TryReadUInt32(ref boxSize);
                // The box size is stored big-endian while TryReadUInt32 reads in machine order, so
                // the bytes are reversed. On a little-endian machine the bytes 00 00 00 18 give
                // 24.
                boxSize = boxSize.ReverseBytes32();
                // A size below 12 cannot hold the type and a brand, so the file is rejected.
                if (boxSize < 12u)
                {
                    return false;
                }
                uint tag = 0u;
                stream.TryReadUInt32(ref tag);
                // Compared without reversing, because FourCc builds the value in the same byte
                // order as the read.
                if (tag != FourCc('f', 't', 'y', 'p'))
                {
                    return false;
                }
                // Every 4-byte word after size and type is tested as a brand, the major brand and
                // minor version included. A 24-byte box gives (24 - 8) / 4 = 4 words.
                int brandCount = (int)(boxSize - 8u) / 4;
                for (int i = 0; i < brandCount; i++)
                {
                    stream.TryReadUInt32(ref tag);
                    // The first word equal to one of the six accepted brands, such as heic or
                    // mif1, ends the check with true.
                    if (tag == FourCc('m', 'i', 'f', '1') || tag == FourCc('m', 's', 'f', '1') || tag == FourCc('h', 'e', 'i', 'c') || tag == FourCc('h', 'e', 'i', 'x') || tag == FourCc('h', 'e', 'v', 'c') || tag == FourCc('h', 'e', 'v', 'x'))
                    {
                        return true;
                    }
                }
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Runtime form of a FormatDefinition, with the extension string split into a list. Ranges,
        /// ContainerRules and Aliases are not filled from a definition and stay null unless a
        /// caller sets them.
        /// </summary>
        public class FormatEntry
        {
            public CommandId Format;
            public string Description;
            public List<byte[]> ByteSignatures;
            public List<string> TextSignatures;
            public Func<FileStream, bool> StreamMatcher;
            public List<OperationKind> Ranges;
            public List<OperationKind> ContainerRules;
            public List<string> Extensions;
            public List<string> Aliases;
            /// <summary>
            /// Leaves every field at its default, so all lists are null.
            /// </summary>
            public FormatEntry()
            {
            }
            /// <summary>
            /// Shares the definition's signature lists and matcher by reference instead of copying
            /// them.
            /// </summary>
            public FormatEntry(FormatDefinition definition)
            {
                this.Format = definition.Format;
                this.Description = definition.Name;
                this.ByteSignatures = definition.ByteSignatures;
                this.TextSignatures = definition.TextSignatures;
                this.StreamMatcher = definition.StreamMatcher;
                // Split keeps the order, so "doc;dot" gives [doc, dot] and Extensions[0] is the
                // primary extension GetExtension returns.
                this.Extensions = definition.Extensions.Split(new char[] { ';' }).ToList();
            }
            /// <summary>
            /// When byte signatures are present they decide alone. Text signatures are checked only
            /// when there are no byte signatures, and a row with neither returns false.
            /// </summary>
            internal bool MatchesHeader(byte[] header)
            {
                if (!CollectionExtensions.IsNullOrEmpty<byte[]>(this.ByteSignatures))
                {
                    foreach (var signature in this.ByteSignatures)
                    {
                        // Each byte signature is compared from offset 0 of the header, so it must
                        // be a prefix. The first hit returns true.
                        if (ByteArrayHelper.RangeEquals(header, 0, signature, 0, signature.Length))
                        {
                            return true;
                        }
                    }
                }
                else if (!CollectionExtensions.IsNullOrEmpty<string>(TextSignatures))
                {
                    foreach (var signature in this.TextSignatures)
                    {
                        // A signature longer than the header is skipped instead of compared.
                        if (header.Length >= signature.Length)
                        {
                            try
                            {
                                // Decodes as many header bytes as the signature has chars and
                                // passes them to FileHelpers.IsWildcardMatch with the signature
                                // and false. Any exception is swallowed and the next signature is
                                // tried.
                                if (FileHelpers.IsWildcardMatch(Encoding.UTF8.GetString(header, 0, signature.Length), signature, false))
                                {
                                    return true;
                                }
                            }
                            catch { }
                        }
                    }
                }
                return false;
            }
            /// <summary>
            /// Returns the matcher's result, or false when the entry has none. It does not reset
            /// the stream, so the caller must position it.
            /// </summary>
            internal bool MatchesStream(FileStream stream)
            {
                if (StreamMatcher != null)
                {
                    return StreamMatcher(stream);
                }
                return false;
            }
        }
        /// <summary>
        /// Linear search by format id. Returns null when no row has that id, e.g. for
        /// Document_Other.
        /// </summary>
        public FormatEntry FindEntry(CommandId format)
        {
            if (entries.Count == 0)
            {
                BuildEntries();
            }
            int index = entries.FindIndex(c => c.Format == format);
            if (index == -1)
            {
                return null;
            }
            return entries[index];
        }
        /// <summary>
        /// With readContent true the file's bytes decide and the extension is ignored; otherwise
        /// only the extension is compared. format stays Invalid unless Ok is returned.
        /// </summary>
        public ErrorCode DetectPath(string path, out CommandId format, bool readContent)
        {
            format = CommandId.Invalid;
            // A null or empty path gives UnsupportedFileType, while an empty extension further
            // down gives InvalidParameter.
            if (StringExtensions.IsNullOrEmpty(path))
            {
                return ErrorCode.UnsupportedFileType;
            }
            if (entries.Count == 0)
            {
                BuildEntries();
            }
            if (readContent)
            {
                return DetectByContent(path, ref format);
            }
            // The result is compared directly with the lowercase, dotless table extensions, so it
            // only matches in that form.
            string extension = FileHelpers.GetLowerPathWithoutLeadingChar(path);
            if (StringExtensions.IsNullOrEmpty(extension))
            {
                return ErrorCode.InvalidParameter;
            }
            // The first entry listing the extension wins, in table order.
            foreach (var entry in entries)
            {
                if (entry.Extensions.Any(a => a == extension))
                {
                    format = entry.Format;
                    return ErrorCode.Ok;
                }
            }
            return ErrorCode.UnsupportedFileType;
        }
        /// <summary>
        /// Takes a bare extension, lowercases it and returns the first entry listing it. "PDF"
        /// matches the pdf row, but ".pdf" matches nothing, because the table stores extensions
        /// without dots.
        /// </summary>
        public ErrorCode DetectByExtension(string extension, out CommandId format)
        {
            format = CommandId.Invalid;
            if (StringExtensions.IsNullOrEmpty(extension))
            {
                return ErrorCode.UnsupportedFileType;
            }
            if (entries.Count == 0)
            {
                BuildEntries();
            }
            extension = extension.ToLowerInvariant();
            foreach (var entry in entries)
            {
                if (entry.Extensions.Any(a => a == extension))
                {
                    format = entry.Format;
                    return ErrorCode.Ok;
                }
            }
            return ErrorCode.UnsupportedFileType;
        }
        /// <summary>
        /// Returns the first extension in the row's list, without a dot; Document_Step gives "stp".
        /// A format with no row gives the fallback.
        /// </summary>
        public string GetExtension(CommandId format, string fallback = "ext")
        {
            return FindEntry(format)?.Extensions[0] ?? fallback;
        }
        /// <summary>
        /// Reached only through DetectPath, which has already built the entries. A missing file
        /// gives FileNotFound and a file matching no entry gives FileFormatNotSupported. Any
        /// exception inside the try, including failure to open, gives FileAccessDenied.
        /// </summary>
        private ErrorCode DetectByContent(string path, ref CommandId format)
        {
            if (!FileHelpers.FileExists(path))
            {
                return ErrorCode.FileNotFound;
            }
            try
            {
                // Signatures only ever see the first 256 bytes. In a shorter file the rest of the
                // buffer stays zero.
                byte[] header = new byte[256];
                using (FileStream stream = File.Open(path, FileMode.Open, FileAccess.Read))
                {
                    // An empty file is reported as FileHasZeroLength, not as an unknown format.
                    if (stream.Read(header, 0, header.Length) == 0)
                    {
                        return ErrorCode.FileHasZeroLength;
                    }
                    // Entries are tried in table order and the first match returns. Rows without a
                    // signature or matcher never match, so most document formats cannot be found
                    // this way.
                    foreach (FormatEntry entry in entries)
                    {
                        // An entry with a stream matcher is judged only by that matcher, and its
                        // header signatures are never tried.
                        if (entry.StreamMatcher != null)
                        {
                            // Reset because the header read and any earlier matcher have moved the
                            // stream.
                            stream.Position = 0;
                            if (!entry.MatchesStream(stream))
                            {
                                continue;
                            }
                            format = entry.Format;
                            return ErrorCode.Ok;
                        }
                        if (entry.MatchesHeader(header))
                        {
                            format = entry.Format;
                            return ErrorCode.Ok;
                        }
                    }
                }
                return ErrorCode.FileFormatNotSupported;
            }
            catch { }
            return ErrorCode.FileAccessDenied;
        }
        /// <summary>
        /// Works like content detection on a buffer the caller supplies, so entries that need a
        /// stream matcher, such as HEIF, are never found here. No match gives UnsupportedFileType.
        /// </summary>
        public ErrorCode DetectByHeader(byte[] header, out CommandId format)
        {
            format = CommandId.Invalid;
            if (entries.Count == 0)
            {
                BuildEntries();
            }
            foreach (var entry in entries)
            {
                if (entry.MatchesHeader(header))
                {
                    format = entry.Format;
                    return ErrorCode.Ok;
                }
            }
            return ErrorCode.UnsupportedFileType;
        }
        /// <summary>
        /// Clearing first keeps exactly one entry per definition, in table order, even if called
        /// again.
        /// </summary>
        private void BuildEntries()
        {
            entries.Clear();
            foreach (var definition in Definitions)
            {
                entries.Add(new FormatEntry(definition));
            }
        }
        /// <summary>
        /// Static and independent of any instance's entries. Returns the first extension of each
        /// table row, one item per row, in table order.
        /// </summary>
        public static List<string> GetPrimaryExtensions()
        {
            List<string> result = new List<string>();
            foreach (var definition in Definitions)
            {
                string[] parts = definition.Extensions.Split(new char[] { ';' });
                result.Add(parts[0]);
            }
            return result;
        }
        /// <summary>
        /// True for the five compressed formats in the table.
        /// </summary>
        public static bool IsArchiveFormat(CommandId format)
        {
            switch (format)
            {
                case CommandId.Compressed_Zip:
                case CommandId.Compressed_Rar:
                case CommandId.Compressed_7z:
                case CommandId.Compressed_Tar:
                case CommandId.Compressed_Gz:
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Groups the two Outlook store formats with the p7m encrypted message.
        /// </summary>
        public static bool IsMailContainer(CommandId format)
        {
            switch (format)
            {
                case CommandId.Mail_Pst:
                case CommandId.Mail_Ost:
                case CommandId.Encrypted_P7m:
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Decides from the path text alone and ignores case, comparing against dotted upper-case
        /// extensions. It also accepts ".GZIP", which has no table row.
        /// </summary>
        public static bool IsArchivePath(string path)
        {
            string extension = PathHelper.GetFileExtension(path).ToUpperInvariant();
            if (extension == ".ZIP" || extension == ".RAR" || extension == ".7Z" || extension == ".TAR" || extension == ".GZIP" || extension == ".GZ")
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// A narrower set than the Document_ rows of the table: Ppt, Pptx and the CAD rows return
        /// false. Document_Xml, which sits among the vector rows, returns true.
        /// </summary>
        public static bool IsDocumentFormat(CommandId format)
        {
            switch (format)
            {
                case CommandId.Document_Doc:
                case CommandId.Document_Xls:
                case CommandId.Document_Msg:
                case CommandId.Document_Eml:
                case CommandId.Document_Xps:
                case CommandId.Document_Openxps:
                case CommandId.Document_Docx:
                case CommandId.Document_Xlsx:
                case CommandId.Document_Emlx:
                case CommandId.Document_Odt:
                case CommandId.Document_Pdf:
                case CommandId.Document_Html:
                case CommandId.Document_Xml:
                case CommandId.Document_Mht:
                case CommandId.Document_Rtf:
                case CommandId.Document_Wpd:
                case CommandId.Document_Txt:
                case CommandId.Document_Csv:
                case CommandId.Document_Epub:
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Tests a range of CommandId values, so the answer depends on the enum's numeric order,
        /// not on the table, where Picture_Heif is listed sixth among the picture rows.
        /// </summary>
        public static bool IsImageFormat(CommandId format)
        {
            return format >= CommandId.Picture_Jpeg && format <= CommandId.Picture_Heif;
        }
        /// <summary>
        /// Includes Document_Other, which has no table row, and leaves out rows such as Jpeg, Png
        /// and Bmp, so those return false.
        /// </summary>
        public static bool IsSupportedFormat(CommandId format)
        {
            switch (format)
            {
                case CommandId.Document_Doc:
                case CommandId.Document_Xls:
                case CommandId.Document_Ppt:
                case CommandId.Document_Pub:
                case CommandId.Document_Vsd:
                case CommandId.Document_Msg:
                case CommandId.Document_Eml:
                case CommandId.Document_Mpp:
                case CommandId.Document_Other:
                case CommandId.Document_Xps:
                case CommandId.Document_Openxps:
                case CommandId.Document_Ics:
                case CommandId.Document_Docx:
                case CommandId.Document_Xlsx:
                case CommandId.Document_Pptx:
                case CommandId.Document_Vsdx:
                case CommandId.Document_Emlx:
                case CommandId.Document_Odt:
                case CommandId.Document_Ods:
                case CommandId.Document_Odp:
                case CommandId.Document_Odg:
                case CommandId.Document_Odf:
                case CommandId.Document_Pdf:
                case CommandId.Document_Xml:
                case CommandId.Document_Mht:
                case CommandId.Document_Rtf:
                case CommandId.Document_Wpd:
                case CommandId.Document_Txt:
                case CommandId.Document_Csv:
                case CommandId.Document_Epub:
                case CommandId.Document_Dwg:
                case CommandId.Document_Dxf:
                case CommandId.Document_Eprt:
                case CommandId.Document_Eprtx:
                case CommandId.Document_Easm:
                case CommandId.Document_Easmx:
                case CommandId.Document_Edrw:
                case CommandId.Document_Edrwx:
                case CommandId.Document_Sldprt:
                case CommandId.Document_Sldasm:
                case CommandId.Document_Slddrw:
                case CommandId.Document_Prtdot:
                case CommandId.Document_Asmdot:
                case CommandId.Document_Drwdot:
                case CommandId.Document_3dxml:
                case CommandId.Document_Stl:
                case CommandId.Document_Cals:
                case CommandId.Document_Prt:
                case CommandId.Document_Xpr:
                case CommandId.Document_Asm:
                case CommandId.Document_Xas:
                case CommandId.Document_Step:
                case CommandId.Vector_Cgm:
                case CommandId.Vector_Ps:
                case CommandId.Vector_Pcl:
                case CommandId.Vector_Prn:
                case CommandId.Picture_Tiff:
                case CommandId.Picture_Gif:
                case CommandId.Picture_Dcx:
                case CommandId.Picture_Heif:
                case CommandId.Vector_Cdr:
                case CommandId.Vector_Swf:
                case CommandId.Vector_Zpl:
                case CommandId.Vector_Epl:
                case CommandId.Vector_Dft:
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Path.GetExtension keeps the leading dot, hence the dotted cases. The seven extensions
        /// correspond to the seven formats accepted by IsMailOrPdf.
        /// </summary>
        public static bool IsMailOrPdfExtension(string path)
        {
            string extension = Path.GetExtension(path).ToUpperInvariant();
            switch (extension)
            {
                case ".PST":
                case ".EMLX":
                case ".OST":
                case ".MSG":
                case ".P7M":
                case ".EML":
                case ".PDF":
                    return true;
                default:
                    return false;
            }
        }
        public static bool IsMailOrPdf(CommandId format)
        {
            switch (format)
            {
                case CommandId.Document_Msg:
                case CommandId.Document_Eml:
                case CommandId.Document_Emlx:
                case CommandId.Document_Pdf:
                case CommandId.Mail_Pst:
                case CommandId.Mail_Ost:
                case CommandId.Encrypted_P7m:
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Only these six formats return true, and office formats such as Docx are not among them.
        /// </summary>
        public static bool IsMultiPage(CommandId format)
        {
            switch (format)
            {
                case CommandId.Document_Msg:
                case CommandId.Document_Eml:
                case CommandId.Document_Pdf:
                case CommandId.Picture_Jpeg:
                case CommandId.Picture_Tiff:
                case CommandId.Picture_Heif:
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// True only for the two spreadsheet and two AutoCAD formats listed.
        /// </summary>
        public static bool IsSpreadsheetOrCad(CommandId format)
        {
            switch (format)
            {
                case CommandId.Document_Xls:
                case CommandId.Document_Xlsx:
                case CommandId.Document_Dwg:
                case CommandId.Document_Dxf:
                    return true;
                default:
                    return false;
            }
        }
    }
}
