/*
 * Keeps the program settings in DocuFreezer.ini inside a DocuFreezer folder under the shared
 * Documents folder. The constructor builds that path and creates the folder. Load reads the file
 * and hands values to MainWindow and its tpc, each with a default for a missing key. Save rebuilds
 * the content from those same objects and writes it back. Load must run before Save, because Save
 * uses the mw field that only Load sets.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows;
using Utils;

namespace DocuFreezer
{
	public class IniFileEx: Utils.IniFile
	{
	    internal const string sn_Convert   = "Convert";
	    internal const string sn_Interface = "Interface";

		private MainWindow mw;
		private string     path;

    public string Path {get {return path;}}

		public IniFileEx()
		{
			path = GetIniPath();

      try
      {
        // A failure to create the folder is ignored here and only shows up later, when loading or
        // saving fails.
        Directory.CreateDirectory(path);
      }
      catch {}

			path += @"\DocuFreezer.ini";
		}

		public bool Load()
		{
			mw = Application.Current.MainWindow as MainWindow;
      Clear();

      // The result is returned only at the end, and the settings below are read whether or not the
      // file loaded, each falling back to its default.
      bool result = LoadFromFile(path);

      mw.tpc.LoadCommunicatorSetting(this, sn_Convert);
      mw.tpc.LoadConvertSetting(this, sn_Convert);
      mw.OutFolder        = GetString(sn_Convert, "OutFolder", Environment.GetFolderPath(Environment.SpecialFolder.Personal));
      mw.outFileType      = Func.GetFileType(this, sn_Convert, "OutFormat", mw.tpc.fileInfo, 0, Const.FileType.Pdf);
      mw.removeSource     = GetBool(sn_Convert, "DeleteSource", false);
      mw.tpc.LoadOutFormatSettings(this, "OutFormat_");

      mw.showConvertedInfoDlg       = GetBool(sn_Interface, "ShowConvertedInfoDlg", true);
      mw.removeConvertedItemsCbx    = GetBool(sn_Interface, "RemoveConvertedItemsCbx", true);
      mw.restoreLastSession         = GetBool(sn_Interface, "RestoreLastSession", false);
      mw.isUniqueContent            = GetBool(sn_Interface, "IsUniqueContent", true);
      // Verbosity is stored as a plain integer and cast back to the enum, with 3 as the default.
      mw.log.VerbosityLevel         = (Logger.Verbosity)GetInt(sn_Interface, "LogVerbosity", 3);
      List<string> fmList = GetStringList(sn_Interface, "SkipFilesMask");
      // A non-empty stored list replaces the mask list itself, and a missing or empty one resets
      // it to two default masks.
      if (!fmList.IsNullOrEmpty())
        mw.skipFilesMask = fmList;
      else
      {
        mw.skipFilesMask.Clear();
        mw.skipFilesMask.Add("~$*.*");
        mw.skipFilesMask.Add("*.db");
      }

      mw.tpc.LoadAdditionalSettings(this);

      return result;
		}

		public bool Save()
		{
      // Settings picked by the "EditOper_" prefix are copied aside before Clear and added back
      // before writing, since nothing below writes them.
      IniFile   editOper = Clone("EditOper_");

      Clear();

      mw.tpc.SaveCommunicatorSetting(this, sn_Convert);
      mw.tpc.SaveConvertSetting(this, sn_Convert);
      SetString(sn_Convert, "OutFolder", mw.OutFolder);
      Func.SetFileType(this, sn_Convert, "OutFormat", mw.tpc.fileInfo, mw.outFileType);
      SetBool(sn_Convert, "DeleteSource", mw.removeSource);
      mw.tpc.SaveOutFormatSettings(this, "OutFormat_");

      SetBool(sn_Interface, "ShowConvertedInfoDlg", mw.showConvertedInfoDlg);
      SetBool(sn_Interface, "RemoveConvertedItemsCbx", mw.removeConvertedItemsCbx);
      SetBool(sn_Interface, "RestoreLastSession", mw.restoreLastSession);
      SetBool(sn_Interface, "IsUniqueContent", mw.isUniqueContent);
      SetInt(sn_Interface, "LogVerbosity", (int)mw.log.VerbosityLevel);
      SetStringList(sn_Interface, "SkipFilesMask", mw.skipFilesMask);
      mw.tpc.SaveAdditionalSettings(this);

      Add(editOper);
      Sort();

      return SaveToFile(path);
		}

		public static string GetIniPath()
		{
			return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) + @"\DocuFreezer";
		}

		/// <summary>
		/// Removes the whole settings folder with everything in it, the ini file included, and
		/// ignores any error.
		/// </summary>
		public static void ClearIniFolder()
		{
			string path = GetIniPath();
      try
      {
  			Directory.Delete(path, true);
      }
      catch {}
		}
	}
}
