/*
 * Manages conversion settings for a backend converter and sends it conversion commands, each as an
 * IniFile. The Load/Save pairs copy the public and internal fields to and from settings files, and
 * ConvertFile turns the current field values into a "Query" section. FillConversionsList asks the
 * backend which source formats can reach each entry of outFormats, caches the answer and notes
 * which apps must be installed or updated. CanConvertFile uses that cache to say whether a file
 * can be converted or which app it needs. Load the settings before calling these methods, because
 * the fields shape both the conversion query and the conversion list.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using Utils;

#endregion

namespace TaskProcessor.Communicator
{
    /// <summary>
    ///   Класс реализует богатый функционал Конвертера
    /// </summary>
    public class Converter : Communicator
    {
        /// <summary>
        /// Output name template sent as OutFileNameTemplate; LoadConvertSetting falls back to this
        /// same string when the key is missing.
        /// </summary>
        internal string outFileNameTemplate = @"*SFNAME**WSNAME**SFMPAGENO*.*DFEXT*";
        public bool overwriteExistingFiles = false;
        public bool grayscale = false;
        /// <summary>
        /// Sent only through OnFillLoadingSettings, not in the ConvertFile query.
        /// </summary>
        internal bool splitWorksheets = false;

        /// <summary>
        /// Null until LoadConvertSetting reads "SrcPwd"; ConvertFile writes it as the "SrcPwd" list
        /// whether or not it is null.
        /// </summary>
        internal List<string> srcPwd = null;
        /// <summary>
        /// Written by OnFillGlobalSettings as it stands; SaveAdditionalSettings writes a
        /// one-element list with an empty string in place of null.
        /// </summary>
        public List<string> SHXFontFolders = null;

        public bool gifInterlace = false;
        public bool gifNearbyFramesInterpolation = false;
        /// <summary>
        /// pdfMerge and pdfCombineFile go into the query only when the target format is Pdf.
        /// </summary>
        public Const.MergeType pdfMerge = Const.MergeType.None;
        public string pdfCombineFile = "Combined.pdf";
        public bool pdfA = false;
        public bool pdfOcr = false;
        public bool pdfMinSize = false;
        public bool pdfText2Curves = false;

        /// <summary>
        /// tiffMerge and tiffCombineFile go into the query only when the target format is Tiff.
        /// </summary>
        public Const.MergeType tiffMerge = Const.MergeType.None;
        public string tiffCombineFile = "Combined.tif";
        public bool textOcr = false;
        public bool xpsMinSize = false;

        /// <summary>
        ///   Текст о демо версии
        /// </summary>
        public string DemoVersionText { get; set; }

        /// <summary>
        ///   Ссылка чтобы купить
        /// </summary>
        public string DemoVersionLink { get; set; }

        /// <summary>
        ///   Настройки операций редактирования
        /// </summary>
        public IniFile EditOperSettings { get; set; }

        /// <summary>
        ///   Конвертировать файл с имененм filepath, в указанный формат outFileType
        ///   одновременно проверив и возвратив результат в result
        /// </summary>
        public Const.ERetcode ConvertFile(string filepath, string archive, string outFolder,
            Const.FileType outFileType, out IniFile result)
        {
            // Set first so every early return leaves result null; it holds an ini only after a
            // command has been sent.
            result = null;

            // While the base-class executor is running, no query is built and nothing is logged.
            if (executorDoing)
            {
                return Const.ERetcode.rc_ProcessBusy;
            }

            if (log != null)
            {
                log.Log(string.Format("Convert \"{0}\" to {1}, out folder: \"{2}\"\n", filepath, outFileType,
                    outFolder));
            }

            // The query is built from the current field values, so any Load* call must come before
            // this method to take effect.
            var ini = new IniFile();
            ini.SetString("Query", "Job", "Query");
            ini.SetString("Query", "Verb", "ConvertFile");
            ini.SetString("Query", "Filepath", filepath);
            ini.SetString("Query", "PageRange", pageRange);
            ini.SetStringList("Query", "SrcPwd", srcPwd);
            // The Archive key is omitted, not written empty, when no archive is given.
            if (!archive.IsNullOrEmpty())
            {
                ini.SetString("Query", "Archive", archive);
            }

            // OutFolder goes through Func.NormalizePath; the input path is passed as given.
            ini.SetString("Query", "OutFolder", Func.NormalizePath(outFolder));
            ini.SetInt("Query", "RasterizationResolution", rasterizationResolution);
            ini.SetInt("Query", "ConvertAttachments", (int) convertAttachments);

            ini.SetBool("Query", "Grayscale", grayscale);
            ini.SetString("Query", "OutFileNameTemplate", outFileNameTemplate);
            ini.SetBool("Query", "OverwriteExistingFiles", overwriteExistingFiles);

            // With demo text set, a fixed EditOper_666_AddDemoLabel section is added: text on the
            // first and last pages, rotated 90 degrees and centred, with an empty URL when
            // DemoVersionLink is null.
            if (!DemoVersionText.IsNullOrEmpty())
            {
                ini.SetString("EditOper_666_AddDemoLabel", "Text", DemoVersionText);
                ini.SetString("EditOper_666_AddDemoLabel", "URL", DemoVersionLink ?? "");
                ini.SetString("EditOper_666_AddDemoLabel", "PageRange", "1,last");
                ini.SetInt("EditOper_666_AddDemoLabel", "Angle", 90);
                // unchecked lets colour constants with the high bit set become negative ints
                // instead of failing to compile.
                ini.SetInt("EditOper_666_AddDemoLabel", "TextColor", unchecked((int) 0xff081040));
                ini.SetInt("EditOper_666_AddDemoLabel", "BackColor", unchecked((int) 0x30ffffff));
                ini.SetString("EditOper_666_AddDemoLabel", "FontName", "Arial");
                ini.SetFloat("EditOper_666_AddDemoLabel", "FontSizePercent", (decimal) 1.75);
                ini.SetInt("EditOper_666_AddDemoLabel", "HorAlign", (int) Const.PageLabel_HorAlign.CENTER);
                ini.SetInt("EditOper_666_AddDemoLabel", "VerAlign", (int) Const.PageLabel_VerAlign.CENTER);
                ini.SetFloat("EditOper_666_AddDemoLabel", "XShiftPercent", (decimal) 0.25);
                ini.SetFloat("EditOper_666_AddDemoLabel", "YShiftPercent", (decimal) 60.0);
            }

            // OutFormat is written before the switch, so an unsupported type still leaves it in
            // the ini, but that ini is never sent or returned.
            Func.SetFileType(ini, "Query", "OutFormat", fileInfo, outFileType);
            // Only the keys for the chosen target format are added; for example a Jpeg target gets
            // JpegQuality and PixelType and no PDF or TIFF keys.
            switch (outFileType)
            {
                case Const.FileType.Gif:
                    ini.SetInt("Query", "GifColors", gifColors);
                    ini.SetBool("Query", "Interlace", gifInterlace);
                    ini.SetBool("Query", "CreateGlobalPalette", gifCreateGlobalPalette);
                    ini.SetBool("Query", "NearbyFramesInterpolation", gifNearbyFramesInterpolation);
                    break;
                case Const.FileType.Jpeg:
                    ini.SetInt("Query", "JpegQuality", jpegQuality);
                    ini.SetInt("Query", "PixelType", (int) jpegColorspace);
                    break;
                case Const.FileType.Pdf:
                    ini.SetInt("Query", "MultipageMode", (int) pdfMultipage);
                    ini.SetInt("Query", "MergeType", (int) pdfMerge);
                    ini.SetString("Query", "CombineFile", pdfCombineFile);
                    ini.SetBool("Query", "PdfA", pdfA);
                    ini.SetBool("Query", "OCR", pdfOcr);
                    ini.SetBool("Query", "MinSize", pdfMinSize);
                    ini.SetBool("Query", "Text2Curves", pdfText2Curves);
                    ini.SetIntList("Query", "OCRLanguages", ocrLanguages.Cast<int>().ToList());
                    break;
                case Const.FileType.Png:
                    ini.SetInt("Query", "PixelType", (int) pngColorspace);
                    break;
                case Const.FileType.Tiff:
                    ini.SetInt("Query", "PixelType", (int) tiffColorspace);
                    ini.SetInt("Query", "Compression", ResolveTiffCompression());
                    ini.SetInt("Query", "MultipageMode", (int) tiffMultipage);
                    ini.SetInt("Query", "MergeType", (int) tiffMerge);
                    ini.SetString("Query", "CombineFile", tiffCombineFile);
                    break;
                case Const.FileType.Text:
                    ini.SetInt("Query", "TextMultipage", (int) textMultipage);
                    ini.SetBool("Query", "OCR", textOcr);
                    ini.SetIntList("Query", "OCRLanguages", ocrLanguages.Cast<int>().ToList());
                    break;
                case Const.FileType.Xps:
                    ini.SetBool("Query", "MinSize", xpsMinSize);
                    break;
                case Const.FileType.DocX:
                    //nothing special
                    break;
                // Any format without a case here, such as Gif-like types not listed, stops the
                // call with rc_UnsupportedFileType before SendCommand.
                default:
                    if (log != null)
                        log.Error(string.Format("{0} doesn't support for saving\n", outFileType));
                    return Const.ERetcode.rc_UnsupportedFileType;
            }

            // apply some advanced settings
            if (!EditOperSettings?.EnumSections("EditOper_")?.IsNullOrEmpty() ?? false)
            {
                ini.Add(EditOperSettings.Clone("EditOper_"));
            }

            // The same ini is passed to SendCommand and is then handed back as result.
            Const.ERetcode rc = SendCommand(ini);

            result = ini;

            // The log file at logTPFilepath is merged into log when there is one, and is deleted
            // in every case, so a later call starts with no stale entries.
            if (log != null)
                log.AppendFrom(logTPFilepath);
            Func.DeleteFile(logTPFilepath);
            if (log != null)
            {
                if (rc == Const.ERetcode.rc_Ok)
                    log.Ok(" Ok \n");
                else
                    log.Error("rc=" + Func.GetErrorCodeString(rc) + "\n");
                log.Log("\n");
            }

            return rc;
        }

        /// <summary>
        /// Picks the TIFF Compression value to send from tiffCompression and tiffColorspace, so
        /// that fax codecs are never paired with colour data and JPEG codecs are never paired with
        /// mono data.
        /// </summary>
        private int ResolveTiffCompression()
        {
            var compression = tiffCompression;
            // Auto, or any value outside the fax, JPEG, CCITT, ZIP and Flate groups, becomes CCITT
            // for PT_MONO and ZIP for every other pixel type.
            if (compression == Const.TiffCompression.cmprsAuto ||
                !(IsFaxCmprs() || IsJpgCmprs() ||
                  compression == Const.TiffCompression.cmprsCCITT ||
                  compression == Const.TiffCompression.cmprsZIP ||
                  compression == Const.TiffCompression.cmprsFlate))
            {
                if (tiffColorspace == Const.PixelType.PT_MONO)
                {
                    return (int)Const.TiffCompression.cmprsCCITT;
                }
                else
                {
                    return (int)Const.TiffCompression.cmprsZIP;
                }
            }
            // An explicit choice that does not fit the colour space is swapped: mono with OJPEG or
            // JPEG gives CCITT, and for example PT_RGB_24 with FAX_T4 gives ZIP.
            if (tiffColorspace == Const.PixelType.PT_MONO)
            {
                if (IsJpgCmprs())
                {
                    return (int)Const.TiffCompression.cmprsCCITT;
                }
            }
            else
            {
                if (IsFaxCmprs())
                {
                    return (int)Const.TiffCompression.cmprsZIP;
                }
            }
            // Every other combination, such as PT_RGB_24 with Flate, keeps the configured
            // compression.
            return (int)tiffCompression;
        }

        /// <summary>
        /// True for the three FAX codecs MH, T4 and T6; CCITT is tested separately by the caller.
        /// </summary>
        private bool IsFaxCmprs()
        {
            return tiffCompression == Const.TiffCompression.cmprsFAX_MH ||
                tiffCompression == Const.TiffCompression.cmprsFAX_T4 || tiffCompression == Const.TiffCompression.cmprsFAX_T6;
        }

        /// <summary>
        /// True for both the OJPEG and JPEG codecs.
        /// </summary>
        private bool IsJpgCmprs()
        {
            return tiffCompression == Const.TiffCompression.cmprsOJPEG || tiffCompression == Const.TiffCompression.cmprsJPEG;
        }

        /// <summary>
        ///   Загружает настройки конвертации
        /// </summary>
        public void LoadConvertSetting(IniFile ini, string section)
        {
            restoreSubfolders = ini.GetBool(section, "RestoreSubfolders", true);
            convertAttachments = (Const.TreatAttachments)ini.GetInt(section, "ConvertAttachments",
                (int)Const.TreatAttachments.Separate);
            grayscale = ini.GetBool(section, "Grayscale", false);
            rasterizationResolution = ini.GetInt(section, "RasterizationResolution", 300);
            overwriteExistingFiles = ini.GetBool(section, "OverwriteExistingFiles", false);
            pageRange = ini.GetString(section, "PageRange", "all");
            // Stays null if the key is missing, which ConvertFile then writes as it stands.
            srcPwd = ini.GetStringList(section, "SrcPwd");
            // Formats are read through fileInfo; when the list comes back null or empty, the fixed
            // set of Jpeg, Pdf, Png, Text and Tiff is used instead.
            outFormats = Func.GetFileTypesList(ini, section, "OutFormats", fileInfo);
            if (outFormats.IsNullOrEmpty())
            {
                outFormats = new List<Const.FileType>{ Const.FileType.Jpeg, Const.FileType.Pdf, Const.FileType.Png,
                    Const.FileType.Text, Const.FileType.Tiff };
            }
            outFileNameTemplate = ini.GetString(section, "OutFileNameTemplate", @"*SFNAME**WSNAME**SFMPAGENO*.*DFEXT*");
            worksheetName = ini.GetString(section, "WorksheetName", @"*all*");
            splitWorksheets = ini.GetBool(section, "SplitWorksheets", false);

            // A missing OcrLanguages key clears the current list instead of keeping the earlier
            // languages.
            var lst = ini.GetIntList(section, "OcrLanguages");
            if (lst != null)
            {
                ocrLanguages = lst.Cast<Const.OCRLanguage>().ToList();
            }
            else
            {
                ocrLanguages.Clear();
            }

            // Helper preferences are rebuilt from scratch on each load, so entries missing from
            // the ini are dropped.
            userPreferences.Clear();
            // Each name is expected as SetHelper_<src>_<dst>; Substring(10) removes the
            // ten-character "SetHelper_" prefix.
            var lstUP = ini.EnumNames(section, "SetHelper_");
            if (lstUP != null)
            {
                foreach (string s in lstUP)
                {
                    // A name needs more than three characters after the prefix, or it is skipped
                    // before it is split.
                    if (s.Length > 13)
                    {
                        // "SetHelper_Pdf_Jpeg" splits into ["Pdf","Jpeg"]; any parts after the
                        // second are ignored.
                        string[] ss = s.Substring(10).Split('_');
                        if (ss.Length >= 2)
                        {
                            Const.FileType src;
                            Const.FileType dst;
                            // Both parts are resolved as file extensions through a dummy name
                            // "A.<part>"; if either fails to resolve, the entry is skipped.
                            if ((fileInfo.GetFileType("A." + ss[0], out src, false) == Const.ERetcode.rc_Ok) &&
                                (fileInfo.GetFileType("A." + ss[1], out dst, false) == Const.ERetcode.rc_Ok))
                            {
                                var value = new List<Const.HelperId>();
                                int i = 0;
                                // Values are indexed entries of the same key, read from index 0
                                // until the first empty string.
                                while (true)
                                {
                                    string str = ini.GetString(section, s, "", i);
                                    if (string.IsNullOrEmpty(str))
                                    {
                                        break;
                                    }
                                    // Names that do not parse to a HelperId are dropped, but
                                    // reading continues with the next index.
                                    Const.HelperId helper = StringExtensions.TryEnumParse<Const.HelperId>(str, Const.HelperId.Unknown, true);
                                    if (helper != Const.HelperId.Unknown)
                                    {
                                        value.Add(helper);
                                    }
                                    i++;
                                }
                                // A pair with no valid helpers is not stored; for a duplicate pair
                                // only the first entry is kept.
                                if (value.Count > 0)
                                {
                                    var key = new Tuple<Const.FileType, Const.FileType>(src, dst);
                                    if (!userPreferences.ContainsKey(key))
                                    {
                                        userPreferences.Add(key, value);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        ///   Сохраняет настройки конвертации
        /// </summary>
        public void SaveConvertSetting(IniFile ini, string section)
        {
            // Writes the same keys that LoadConvertSetting reads, so the two methods round-trip.
            ini.SetBool(section, "RestoreSubfolders", restoreSubfolders);
            ini.SetInt(section, "ConvertAttachments", (int) convertAttachments);
            ini.SetBool(section, "Grayscale", grayscale);
            ini.SetInt(section, "RasterizationResolution", rasterizationResolution);
            ini.SetBool(section, "OverwriteExistingFiles", overwriteExistingFiles);
            ini.SetString(section, "PageRange", pageRange);
            ini.SetStringList(section, "SrcPwd", srcPwd);
            Func.SetFileTypesList(ini, section, "OutFormats", fileInfo, outFormats);
            ini.SetString(section, "OutFileNameTemplate", outFileNameTemplate);
            ini.SetString(section, "WorksheetName", worksheetName);
            ini.SetBool(section, "SplitWorksheets", splitWorksheets);
            ini.SetIntList(section, "OcrLanguages", ocrLanguages.Cast<int>().ToList());

            // Each pair's helper list becomes indexed values under SetHelper_<src>_<dst>, using
            // the enum names, which LoadConvertSetting parses back.
            foreach (KeyValuePair<Tuple<Const.FileType, Const.FileType>, List<Const.HelperId>> v in userPreferences)
            {
                for (int i = 0; i < v.Value.Count; ++i)
                {
                    ini.SetString(section, $"SetHelper_{v.Key.Item1}_{v.Key.Item2}",
                        Enum.GetName(typeof(Const.HelperId), v.Value[i]), i);
                }
            }
        }

        /// <summary>
        ///   Загружает дополнительные настройки конвертации (общие для всех конвертаций)
        /// </summary>
        public void LoadAdditionalSettings(IniFile ini)
        {
            // Shared CAD font settings live in the fixed "CADLib" section, not in a caller-chosen
            // one.
            tryUseSHXFonts = ini.GetBool("CADLib", "TryUseSHXFonts", true);
            SHXFontFolders = ini.GetStringList("CADLib", "SHXFontFolders");
        }

        /// <summary>
        ///   Сохраняет дополнительные настройки конвертации (общие для всех конвертаций)
        /// </summary>
        public void SaveAdditionalSettings(IniFile ini)
        {
            ini.SetBool("CADLib", "TryUseSHXFonts", tryUseSHXFonts);
            // A null folder list is saved as one empty entry.
            ini.SetStringList("CADLib", "SHXFontFolders", SHXFontFolders ?? new List<string> {""});
        }

        /// <summary>
        ///   Загрузка настроек формата конвертации
        /// </summary>
        public void LoadOutFormatSettings(IniFile ini, string sectionNamePrefix)
        {
            // Each format has its own section named from the prefix plus a suffix, for example a
            // prefix "Fmt_" gives "Fmt_Jpg" and "Fmt_Tif".
            string section = sectionNamePrefix+"Jpg";
            jpegColorspace = (Const.PixelType) ini.GetInt(section, "PixelType", 100729608);
            jpegQuality = ini.GetInt(section, "Quality", 85);

            section = sectionNamePrefix+"Pdf";
            // When the key is missing, Multipage falls back to SeparateFiles, while the field's
            // own initial value is AsIs.
            pdfMultipage = (Const.MultipageType) ini.GetInt(section, "Multipage", (int) Const.MultipageType.SeparateFiles);
            pdfMerge = (Const.MergeType) ini.GetInt(section, "Merge", (int)Const.MergeType.None);
            pdfA = ini.GetBool(section, "PdfA", false);
            pdfOcr = ini.GetBool(section, "Ocr", false);
            pdfMinSize = ini.GetBool(section, "MinSize", false);
            pdfText2Curves = ini.GetBool(section, "Text2Curves", false);
            pdfCombineFile = ini.GetString(section, "CombineFile", "Combined.pdf");
            
            section = sectionNamePrefix+"Png";
            pngColorspace = (Const.PixelType) ini.GetInt(section, "PixelType", 50397960);

            section = sectionNamePrefix+"Txt";
            textOcr = ini.GetBool(section, "Ocr", false);

            section = sectionNamePrefix+"Tif";
            tiffColorspace = (Const.PixelType) ini.GetInt(section, "PixelType", 50397960);
            // Compression is stored as the requested value; the Auto and mismatch handling happens
            // only when ConvertFile sends it, in ResolveTiffCompression.
            tiffCompression = (Const.TiffCompression) ini.GetInt(section, "Compression", (int)Const.TiffCompression.cmprsAuto);
            tiffMultipage = (Const.MultipageType) ini.GetInt(section, "Multipage", (int) Const.MultipageType.SeparateFiles);
            tiffMerge = (Const.MergeType) ini.GetInt(section, "Merge", (int)Const.MergeType.None);
            tiffCombineFile = ini.GetString(section, "CombineFile", "Combined.tif");

            // Gif settings and textMultipage are neither read nor written here, and keep their
            // current values.
            section = sectionNamePrefix+"Xps";
            xpsMinSize = ini.GetBool(section, "MinSize", false);
        }

        /// <summary>
        ///   Сохранение настроек формата конвертации
        /// </summary>
        public void SaveOutFormatSettings(IniFile ini, string sectionNamePrefix)
        {
            string section = sectionNamePrefix+"Jpg";
            // Pixel types are written with the "{0:X8}" format, as eight hex digits; the other
            // ints use the plain form.
            ini.SetInt(section, "PixelType", (int) jpegColorspace, "{0:X8}");
            ini.SetInt(section, "Quality", jpegQuality);

            section = sectionNamePrefix+"Pdf";
            ini.SetInt(section, "Multipage", (int) pdfMultipage);
            ini.SetInt(section, "Merge", (int) pdfMerge);
            ini.SetBool(section, "PdfA", pdfA);
            ini.SetBool(section, "Ocr", pdfOcr);
            ini.SetBool(section, "MinSize", pdfMinSize);
            ini.SetBool(section, "Text2Curves", pdfText2Curves);
            ini.SetString(section, "CombineFile", pdfCombineFile);
            
            section = sectionNamePrefix+"Png";
            ini.SetInt(section, "PixelType", (int) pngColorspace, "{0:X8}");

            section = sectionNamePrefix+"Txt";
            ini.SetBool(section, "Ocr", textOcr);

            section = sectionNamePrefix+"Tif";
            ini.SetInt(section, "PixelType", (int) tiffColorspace, "{0:X8}");
            ini.SetInt(section, "Compression", (int) tiffCompression);
            ini.SetInt(section, "Multipage", (int) tiffMultipage);
            ini.SetInt(section, "Merge", (int) tiffMerge);
            ini.SetString(section, "CombineFile", tiffCombineFile);

            section = sectionNamePrefix + "Xps";
            ini.SetBool(section, "MinSize", xpsMinSize);
        }

        /// <summary>
        /// Puts the CAD font settings into the "Settings" section of the ini the base class
        /// supplies; a null folder list is passed as null here.
        /// </summary>
        protected override void OnFillGlobalSettings(IniFile ini)
        {
            ini.SetBool("Settings", "TryUseSHXFonts", tryUseSHXFonts);
            ini.SetStringList("Settings", "SHXFontFolders", SHXFontFolders);
        }

        /// <summary>
        /// Worksheet options go into "LoadingSettings", while helper preferences go into
        /// "ConvertSettings" in the same SetHelper_&lt;src&gt;_&lt;dst&gt; indexed form as
        /// SaveConvertSetting.
        /// </summary>
        protected override void OnFillLoadingSettings(IniFile ini)
        {
            ini.SetString("LoadingSettings", "WorksheetName", worksheetName);
            ini.SetBool("LoadingSettings", "SplitWorksheets", splitWorksheets);

            if (!userPreferences.IsNullOrEmpty())
            {
                foreach (KeyValuePair<Tuple<Const.FileType, Const.FileType>, List<Const.HelperId>> v in userPreferences)
                {
                    for (int i = 0; i < v.Value.Count; ++i)
                    {
                        ini.SetString("ConvertSettings", $"SetHelper_{v.Key.Item1}_{v.Key.Item2}",
                            Enum.GetName(typeof(Const.HelperId), v.Value[i]), i);
                    }
                }
            }
        }

        /// <summary>
        /// Asks the backend once which source formats can become each output format, and records
        /// which apps are needed for formats that cannot yet be handled.
        /// </summary>
        internal Const.ERetcode FillConversionsList()
        {
            // Any entry means the list was already filled, so the backend is not queried again.
            if (availableConversions.Count > 0)
            {
                return Const.ERetcode.rc_Ok;
            }

            var ini = new IniFile();
            ini.SetString("Query", "Verb", "GetConversionsForFormat");
            int i = 0;
            foreach (Const.FileType dstFormat in outFormats)
            {
                // Target formats are sent as DstFormat_0, DstFormat_1 and so on, in outFormats
                // order; the reply is read back in the same order.
                ini.SetInt("Query", string.Format("DstFormat_{0}", i++), (int) dstFormat);
            }

            // The backend's answer is read from this same ini after the call.
            Const.ERetcode rc = SendCommand(ini);
            if (rc != Const.ERetcode.rc_Ok)
            {
                if (log != null)
                    log.Error("FillConversionsList(): rc=" + Func.GetErrorCodeString(rc) + "\n\n");
                // On failure a (Unknown, Unknown) pair is added, so the set is no longer empty and
                // later calls return rc_Ok without querying again.
                availableConversions.Add(new Tuple<Const.FileType, Const.FileType>(Const.FileType.Unknown,
                    Const.FileType.Unknown));
                return rc;
            }

            i = 0;
            foreach (Const.FileType dstFormat in outFormats)
            {
                int j = 0;
                while (true)
                {
                    // For output i the source formats are indexed values of SrcFormat_i, read with
                    // j = 0, 1, ... until one comes back as Unknown.
                    var srcFormat = (Const.FileType) ini.GetInt("Query", string.Format("SrcFormat_{0}", i), -1, j++);
                    if (srcFormat == Const.FileType.Unknown)
                    {
                        break;
                    }
                    availableConversions.Add(new Tuple<Const.FileType, Const.FileType>(srcFormat, dstFormat));
                }
                i++;
            }

            // For each app reported, an app whose status is not CanUsed has its ';'-separated
            // extensions mapped to formats, and each format collects (app, status) pairs in
            // reported order.
            allPossibleApps = ini.GetIntList("Query", "AllPossibleApps").Cast<Const.AppId>().ToList();
            foreach (Const.AppId app in allPossibleApps)
            {
                AppsInfo.AppItemInfo appinfo = appInfo.GetAppInfo(app);
                if ((appinfo != null) && (appinfo.status != Const.AppStatus.CanUsed))
                {
                    string[] exts = appinfo.exts.Split(';');
                    foreach (string ext in exts)
                    {
                        Const.FileType format;
                        if (fileInfo.GetFileType(ext, out format) == Const.ERetcode.rc_Ok)
                        {
                            if (!needInstallApps.ContainsKey(format))
                            {
                                needInstallApps.Add(format, new List<Tuple<Const.AppId, Const.AppStatus>>());
                            }
                            needInstallApps[format].Add(new Tuple<Const.AppId, Const.AppStatus>(app, appinfo.status));
                        }
                    }
                }
            }

            return Const.ERetcode.rc_Ok;
        }

        /// <summary>
        /// Returns true when the file's type can reach any entry of outFormats; otherwise it
        /// returns false and fills needApp and rc to say why.
        /// </summary>
        public bool CanConvertFile(string filepath, out Const.FileType fileType, out Const.AppId needApp, out Const.ERetcode rc)
        {
            needApp = Const.AppId.Unknown;
            rc = Const.ERetcode.rc_UnsupportedFileType;
            // The result of the fill is not checked; after a failed query the cache holds only the
            // (Unknown, Unknown) pair.
            FillConversionsList();
            // If the type cannot be determined from the path, the method returns false with
            // rc_UnsupportedFileType and needApp Unknown.
            if (fileInfo.GetFileType(filepath, out fileType, false) == Const.ERetcode.rc_Ok)
            {
                foreach (Const.FileType outformat in outFormats)
                {
                    if (availableConversions.Contains(new Tuple<Const.FileType, Const.FileType>(fileType, outformat)))
                    {
                        rc = Const.ERetcode.rc_Ok;
                        return true;
                    }
                }
                // Only the first listed app for the type is reported; WrongVersion maps to
                // rc_AppNeedReNewVersion, and any other status maps to rc_AppNeedInstall.
                if (needInstallApps.ContainsKey(fileType))
                {
                    foreach (Tuple<Const.AppId, Const.AppStatus> need in needInstallApps[fileType])
                    {
                        needApp = need.Item1;
                        rc = need.Item2 == Const.AppStatus.WrongVersion
                            ? Const.ERetcode.rc_AppNeedReNewVersion
                            : Const.ERetcode.rc_AppNeedInstall;                
                        break;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Checks one exact (src, dst) pair against the cached conversions, filling the cache first
        /// if it is empty.
        /// </summary>
        public bool CanConvertFile(Const.FileType src, Const.FileType dst)
        {
            FillConversionsList();
            return availableConversions.Contains(new Tuple<Const.FileType, Const.FileType>(src, dst));
        }

        #region Поля

        //информация по форматам
        public AppsInfo appInfo = new AppsInfo();
        /// <summary>
        /// Resolves file types from paths and extensions, here and in the settings loaders.
        /// </summary>
        public FilesInfo fileInfo = new FilesInfo();
        /// <summary>
        /// Maps each (source, target) format pair to an ordered list of helpers, filled by
        /// LoadConvertSetting and written back by SaveConvertSetting and OnFillLoadingSettings.
        /// </summary>
        internal Dictionary<Tuple<Const.FileType, Const.FileType>, List<Const.HelperId>> userPreferences = new Dictionary<Tuple<Const.FileType, Const.FileType>, List<Const.HelperId>>();
        //настройки загрузки файлов
        public Const.TreatAttachments convertAttachments = Const.TreatAttachments.Separate;
        public bool restoreSubfolders = true;
        public int rasterizationResolution = 300;
        public string worksheetName = "*all*";
        /// <summary>
        /// Cast to int lists for the PDF and Text OCRLanguages keys and for the saved settings.
        /// </summary>
        public List<Const.OCRLanguage> ocrLanguages = new List<Const.OCRLanguage>();
        internal string pageRange = @"all";
        public bool tryUseSHXFonts = true;
        /// <summary>
        /// Empty until LoadConvertSetting runs; FillConversionsList and CanConvertFile both walk
        /// it, so it should be loaded before the first conversion check.
        /// </summary>
        internal List<Const.FileType> outFormats = new List<Const.FileType>();
        //отдельные настройки для типов выходных файлов
        public int gifColors = 256;
        public bool gifCreateGlobalPalette = true;
        public Const.PixelType jpegColorspace = Const.PixelType.PT_YCbCr_24;
        public int jpegQuality = 85;
        /// <summary>
        /// The PDF, TIFF and Text multipage modes start as AsIs here.
        /// </summary>
        public Const.MultipageType pdfMultipage = Const.MultipageType.AsIs;
        public Const.PixelType pngColorspace = Const.PixelType.PT_RGB_24;
        public Const.PixelType tiffColorspace = Const.PixelType.PT_RGB_24;
        public Const.TiffCompression tiffCompression = Const.TiffCompression.cmprsAuto;
        public Const.MultipageType tiffMultipage = Const.MultipageType.AsIs;
        public Const.MultipageType textMultipage = Const.MultipageType.AsIs;

        /// <summary>
        /// Cache of (source, target) pairs the backend reported; nothing in this class clears it
        /// once it is filled.
        /// </summary>
        HashSet<Tuple<Const.FileType, Const.FileType>> availableConversions =
            new HashSet<Tuple<Const.FileType, Const.FileType>>();

        /// <summary>
        /// For each source format, the (app, status) pairs that are missing or wrong and block
        /// conversion, in the order FillConversionsList found them.
        /// </summary>
        Dictionary<Const.FileType, List<Tuple<Const.AppId, Const.AppStatus>>> needInstallApps =
            new Dictionary<Const.FileType, List<Tuple<Const.AppId, Const.AppStatus>>>();
        /// <summary>
        /// Replaced by each successful FillConversionsList call with the backend's AllPossibleApps
        /// list.
        /// </summary>
        internal List<Const.AppId> allPossibleApps = new List<Const.AppId>();

        #endregion
    };
}
