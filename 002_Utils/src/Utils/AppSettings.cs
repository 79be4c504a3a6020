 /*
  * Works out where a settings file lives and prepares its folder, either from a special system
  * folder plus a subfolder name or from an explicit file path. A Setup overload must run first,
  * since it fills FolderPath and FilePath, which OnInstall and both ClearFolder methods read. Load
  * and Save are overridable hooks that here only report success.
  */
 using System;
using System.Security.Cryptography;


namespace Utils
{
	public class AppSettings : IniFile
	{
		/// <summary>
		/// The machine-wide application data folder is the default, and OnInstall gives this one
		/// value its own branch.
		/// </summary>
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
			// With FileName "app" and the default extension, the path ends in "\" + SubFolderName
			// + "\app.ini".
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
			// Minus one names no special folder, so OnInstall skips the rights grant and only
			// checks that the folder can be created.
			Fid = (Environment.SpecialFolder)(-1);
			FSExtensions.TryCreateDirectory(FolderPath);
		}


		public RC OnInstall(out string errorDetails)
		{
			errorDetails = "";
			if (FolderPath.IsNullOrEmpty())
				return RC.InvalidParameter;

			// Only the shared folder gets full control for everyone; any other location just needs
			// to exist.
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

			// This last write probe catches a folder that exists but still cannot be written to.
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
		
	}	// class AppSettings
}	// namespace
