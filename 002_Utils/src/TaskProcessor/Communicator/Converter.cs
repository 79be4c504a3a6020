/*
 * Converter works out which source file types can be converted to the configured output formats,
 * and why a conversion is unavailable, by asking the executor once through SendCommand.
 * FillConversionsList sends one GetConversionsForFormat query and reads the reply from the same
 * IniFile. It caches the reply as (source, destination) pairs and as a map from file type to apps
 * that are installed but not usable. Both CanConvertFile overloads fill the cache on first use, so
 * callers need no set-up order. The remaining methods load and save per-format output settings and
 * build output file names from the name template.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utils;

namespace TaskProcessor.Communicator
{
    public class Converter : TaskInvoker
    {
        /// <summary>
        /// Pairs of (source type, output type) reported by the executor; a lone (Unknown, Unknown)
        /// pair marks a failed query.
        /// </summary>
        HashSet<Tuple<FileType, FileType>> availableConversions = new HashSet<Tuple<FileType, FileType>>();
        /// <summary>
        /// For each file type, the apps that could open it but whose status is not CanUsed, in the
        /// order the reply listed them; CanConvertFile reports only the first.
        /// </summary>
        Dictionary<FileType, List<Tuple<AppId, AppStatus>>> needInstallApps = new Dictionary<FileType, List<Tuple<AppId, AppStatus>>>();
        /// <summary>
        /// Replaced by the reply's AllPossibleApps list, which may be null when the key is absent.
        /// </summary>
        public List<AppId> allPossibleApps = new List<AppId>();

        public override void LoadCommunicatorSetting(IniFile ini, string section, bool iniFileReadenOk)
        {
            base.LoadCommunicatorSetting(ini, section, iniFileReadenOk);
            // Acrobat is disabled by default only when no helper was disabled and the ini file
            // could not be read.
            if (disabledHelpers.IsEmpty() && !iniFileReadenOk)
                disabledHelpers.Add(HelperId.Acrobat);
        }
        public override void LoadAdditionalSettings(IniFile ini)
        {
            base.LoadAdditionalSettings(ini);
        }
        public override void SaveAdditionalSettings(IniFile ini)
        {
            base.SaveAdditionalSettings(ini);
        }

        /// <summary>
        /// Загрузить именованные настройки параметров формата при выводе
        /// </summary>
        /// <param name="ini"></param>
        /// <param name="sectionNamePrefix"></param>
        /// <param name="ftype"></param>
        public void LoadOutFormatSettings(IniFile ini, string sectionNamePrefix, FileType? ftype = null)
        {
            // Each settings object reads from the section prefix + its Name, e.g. prefix "Out_"
            // and name "Pdf" give "Out_Pdf"; a null ftype loads every format, otherwise only
            // matching ones.
            foreach (FormatSaveSettings fcxSettings in ofms.Values)
            {
                if (ftype != null)
                {
                    if (ftype == fcxSettings.FileType)
                        fcxSettings.Get(ini, sectionNamePrefix + fcxSettings.Name);
                }
                else
                    fcxSettings.Get(ini, sectionNamePrefix + fcxSettings.Name);
            }
        }
        /// <summary>
        /// Mirror of LoadOutFormatSettings, writing to the same section names, so a save followed
        /// by a load with the same prefix round-trips.
        /// </summary>
        public void SaveOutFormatSettings(IniFile ini, string sectionNamePrefix, FileType? ftype = null)
        {
            foreach (FormatSaveSettings fcxSettings in ofms.Values)
            {
                if (ftype != null)
                {
                    if (ftype == fcxSettings.FileType)
                        fcxSettings.Set(ini, sectionNamePrefix + fcxSettings.Name);
                }
                else
                    fcxSettings.Set(ini, sectionNamePrefix + fcxSettings.Name);
            }
        }
        protected override void OnFillGlobalSettings(IniFile ini)
        {
            base.OnFillGlobalSettings(ini);

            // Stored under the "Settings" section next to whatever the base class writes.
            ini.SetBool("Settings", "TryUseSHXFonts", cad_tryUseSHXFonts);
            ini.SetStringList("Settings", "SHXFontFolders", cad_SHXFontFolders);
        }
        public RC FillConversionsList()
        {
            // The result is cached for the object's lifetime; once any pair is present, including
            // the failure marker, no new query is sent.
            if (availableConversions.Count > 0)
                return RC.Ok;
            
            IniFile task = new IniFile();
            task.SetString("Query", "Verb", "GetConversionsForFormat");
            int fi = 0;
            // Requested outputs are numbered from 0 (DstFormat_0, DstFormat_1, …), and the reply
            // is read back in the same order, so the list must not change between the two loops.
            foreach (FileType outFormat in outFormats)
                task.SetInt("Query", string.Format("DstFormat_{0}", fi++), (int)outFormat);
            RC rc = SendCommand(task);
            if (rc != RC.Ok)
            {
                log?.Error("FillConversionsList(): rc=" + rc.GetDescription() + "\n\n");
                // The failure marker makes the count non-zero, so later calls return Ok without
                // retrying and lookups find no real pair.
                availableConversions.Add(new Tuple<FileType, FileType>(FileType.Unknown, FileType.Unknown));
                return rc;
            }
            fi = 0;
            foreach (FileType outFormat in outFormats)
            {
                for (int si = 0; ; si++)
                {
                    // SrcFormat_{fi} holds several values indexed by si; reading stops at the
                    // first one that yields Unknown.
                    FileType srcFormat = (FileType)task.GetInt("Query", string.Format("SrcFormat_{0}", fi), -1, si);
                    if (srcFormat == FileType.Unknown)
                        break;
                    availableConversions.Add(new Tuple<FileType, FileType>(srcFormat, outFormat));
                }
                fi++;
            }
            // AllPossibleApps is read as integers and cast to AppId.
            allPossibleApps = task.GetIntList("Query", "AllPossibleApps")?.Cast<AppId>().ToList();
            if (allPossibleApps != null)
            {
                foreach (AppId appid in allPossibleApps)
                {
                    AppsInfo.AppItemInfo appinfo = appInfo.GetAppInfo(appid);
                    // Apps with no info or already usable are skipped; only the others mark a file
                    // type as needing an install or update.
                    if (appinfo != null && appinfo.status != AppStatus.CanUsed)
                    {
                        foreach (string ext in appinfo.exts.Split(';'))
                        {
                            if (fileInfo.GetFileType(ext, out FileType ftype) == RC.Ok)
                            {
                                if (!needInstallApps.ContainsKey(ftype))
                                    needInstallApps.Add(ftype, new List<Tuple<AppId, AppStatus>>());
                                // An app is appended once per matching extension, so an app
                                // listing two extensions of the same type appears twice under it.
                                needInstallApps[ftype].Add(new Tuple<AppId, AppStatus>(appid, appinfo.status));
                            }
                        }
                    }
                }
            }
            return RC.Ok;
        }
        /// <summary>
        /// Returns true as soon as the file's type converts to any chosen output. Otherwise needApp
        /// and rc describe the first recorded app for that type, or stay Unknown and
        /// UnsupportedFileType.
        /// </summary>
        public bool CanConvertFile(string filepath, out FileType fileType, out AppId needApp, out RC rc)
        {
            needApp = AppId.Unknown;
            rc = RC.UnsupportedFileType;

            // The return code is ignored; if the query failed, the cache holds only the marker and
            // no pair matches.
            FillConversionsList();
            if (GetFileType(filepath, fileInfo, out fileType) == RC.Ok)
            {
                foreach (FileType ftype in outFormats)
                {
                    if (availableConversions.Contains(new Tuple<FileType, FileType>(fileType, ftype)))
                    {
                        rc = RC.Ok;
                        return true;
                    }
                }
                if (needInstallApps.ContainsKey(fileType))
                {
                    // Only the first recorded app is used; WrongVersion maps to
                    // IncompatibleAppVersion and every other status to ApplicationIsNotInstalled.
                    foreach (Tuple<AppId, AppStatus> appstatus in needInstallApps[fileType])
                    {
                        needApp = appstatus.Item1;
                        rc = appstatus.Item2 == AppStatus.WrongVersion ? RC.IncompatibleAppVersion : RC.ApplicationIsNotInstalled;
                        break;
                    }
                }
            }
            return false;
        }

        public bool CanConvertFile(FileType src, FileType dst)
        {
            FillConversionsList();
            return availableConversions.Contains(new Tuple<FileType, FileType>(src, dst));
        }

        public bool TryBuildOutputFilename(string srcFilepath, FileType outFileType, string outFolder, out string outFilepath)
        {
            outFilepath = null;
            // For Text, Pdf and Tiff with Split multipage output no single path is built and
            // outFilepath stays null; all other types fall through.
            switch (outFileType)
            {
                case FileType.Text:
                    if (S_Text.MultipageType != null && S_Text.MultipageType == MultipageType.Split)
                        return false;
                    break;
                case FileType.Pdf:
                    if (S_Pdf.MultipageType != null && S_Pdf.MultipageType == MultipageType.Split)
                        return false;
                    break;
                case FileType.Tiff:
                    if (S_Tiff.MultipageType != null && S_Tiff.MultipageType == MultipageType.Split)
                        return false;
                    break;
            }
            MacrosWrapper mwrap = new MacrosWrapper { srcFilepath = srcFilepath, dstFileExt = fileInfo.GetFileExtensionByType(outFileType, "ext") };
            // The template is expanded with the source path and the target extension, and the
            // result is joined to outFolder.
            outFilepath = LongPath.CombineTwo(outFolder, mwrap.Expand(outFileNameTemplate));
            return true;
        }
    }
}
