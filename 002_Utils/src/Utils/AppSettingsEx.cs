/*
 * Gives IniFileEx the same settings-location logic: the file path comes from a special folder and
 * subfolder name or from a given path, and its folder is created. Call Setup before OnInstall,
 * ClearFolder or ClearFolder_Logged, because they all use FolderPath. The Load and Save bodies do
 * nothing but return true, leaving real loading and saving to overrides.
 */
using System;
using System.Security.Cryptography;


namespace Utils
{
	public class AppSettingsEx : IniFileEx
	{
		public System.Environment.SpecialFolder	Fid { get; set; } = Environment.SpecialFolder.CommonApplicationData;
		public string							FolderPath { get; protected set; }
		public string							FilePath { get; protected set; }
		public string							SubFolderName { get; set; }
		public string							FileName { get; set; }
		public string							FileExt { get; set; } = "ini";
		public string							FileNameWithExt
		{get {return FileName + "." + FileExt; }}


		public virtual void Setup()
		{
			FolderPath = CreateFolderPath();
			// Only the file name and extension are appended here, so renaming FileName later does
			// not change FilePath until Setup runs again.
			FilePath = FolderPath + @"\" + FileNameWithExt;

			FSExtensions.TryCreateDirectory(FolderPath);
		}


		public virtual void Setup(string customIniPath)
		{
			FolderPath = LongPath.GetParentDirectory(customIniPath);
			FilePath = customIniPath;
			SubFolderName = "";
			FileName = LongPath.GetFileStem(customIniPath);
			FileExt = LongPath.GetFileExtension(customIniPath);
			// Casting minus one stores a value outside the named folders, which makes OnInstall
			// take its create-directory branch.
			Fid = (Environment.SpecialFolder)(-1);
			FSExtensions.TryCreateDirectory(FolderPath);
		}


		public RC OnInstall(out string errorDetails)
		{
			errorDetails = "";
			// A path only appears after a Setup call, so without one the method returns
			// InvalidParameter before touching the disk.
			if (FolderPath.IsNullOrEmpty())
				return RC.InvalidParameter;

			if (Fid == System.Environment.SpecialFolder.CommonApplicationData)
			{
				if (!FSExtensions.TryGrantEveryoneFullControl(FolderPath))
				{
					errorDetails = @"Couldn't create folder """ + FolderPath + "\"\nor set full access rights to it!";
					return RC.FileAccessDenied;
				}
			}
			else if (!FSExtensions.TryCreateDirectory(FolderPath))
			{
				errorDetails = @"Couldn't create folder """ + FolderPath + "\"\nor set full access rights to it!";
				return RC.FileAccessDenied;
			}

			// The write check runs on both branches, after the grant or the creation succeeds.
			if (! FSExtensions.CanWriteToFolder(FolderPath))
			{
				errorDetails = @"Couldn't write to folder """ + FolderPath + "\"\nor set full access rights to that folder!";
				return RC.FileAccessDenied;
			}

			return RC.Ok;
		}


		public bool ClearFolder()
		{
			return FSExtensions.TryDeleteDirectory(FolderPath);
		}


		public bool ClearFolder_Logged(XmlLogger log)
		{
			return FSExtensions.DeleteDirectoryLogged(FolderPath, false, log);
		}


		/// <summary>
		/// Builds the settings folder path from the special folder (Fid) and SubFolderName.
		/// Derived classes may override this to store their settings elsewhere.
		/// </summary>
		/// <returns>the full path of the settings folder</returns>
		protected virtual string CreateFolderPath()
		{
			return Environment.GetFolderPath(Fid) + "\\" + SubFolderName;
		}


		public virtual bool Load()
		{
			return true;
		}


		public virtual bool Save()
		{
			return true;
		}
		
	}	// class AppSettingsEx
}	// namespace
