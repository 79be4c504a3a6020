/*
 * Holds the connection and file-selection settings of an FTP or SFTP source or target, and the
 * address and file list of an HTTP upload. Both types map each field to one entry named prefix
 * plus a fixed key, so Get and Set must be given the same prefix. Clone goes through the INI round
 * trip in Tp_Base.
 */
using System.Collections.Generic;
using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// An FTP or SFTP server, the folder and files to take from it or put on it. The entry names
	/// are those the settings list writes (Tp_DataStructExtender); passwords are stored encoded.
	/// </summary>
	public class Tp_FtpSettings : Tp_Base
	{
		public enum ServerType { FTP = 0, SFTP = 1 }
		/// <summary>
		/// The last three names are aliases with the same values, 0 to 2, so converting a value
		/// back to a name may give either one.
		/// </summary>
		public enum SFTPAuthentication { UserName_and_password = 0, UserName_password_and_SSH_private_key_file = 1, UserName_and_SSH_private_key_file = 2,
			PasswordOrKey = UserName_and_password, KeyAndPassword = UserName_password_and_SSH_private_key_file, KeyOnly = UserName_and_SSH_private_key_file }

		public string hostName = "";
		public string userName = "";
		public string password = "";
		public ServerType type = ServerType.FTP;
		public SFTPAuthentication authentication = SFTPAuthentication.UserName_and_password;
		public string keyFile = "";
		public string keyFilePassword = "";
		public SslMode sslMode = SslMode.None;
		/// <summary>
		/// The default of 21 matches the default FTP type. Get picks 22 instead when the type it
		/// reads is SFTP.
		/// </summary>
		public int port = 21;
		public string startFolder = "";
		public bool recurseSubFolders;
		public bool moveFiles;
		public bool deleteEmptySubfolders;
		public bool keepOriginalSubfolders = true;
		public List<string> includeMasks;
		public List<string> excludeMasks;
		public ExistingFileMode existingFileMode = ExistingFileMode.CreateNewFile;

		public static Tp_FtpSettings FromIni(IniFile ini, string section)
		{
			var rv = new Tp_FtpSettings();
			rv.Get(ini, section);
			return rv;
		}

		/// <summary>
		/// Builds a fresh Tp_FtpSettings from this object's INI form.
		/// </summary>
		public Tp_FtpSettings Clone() { return Clone<Tp_FtpSettings>(); }

		public override void Get(IniFile ini, string section, string entryNamePrefix = "")
		{
			// Every entry falls back to a fixed default, not to the field's current value, so Get
			// overwrites the whole object, including fields already set.
			hostName = ini.GetString(section, entryNamePrefix + "HostName", "");
			userName = ini.GetString(section, entryNamePrefix + "UserName", "");
			password = ini.GetPackedString(section, entryNamePrefix + "Password", "");
			type = (ServerType)ini.GetInt(section, entryNamePrefix + "Type", (int)ServerType.FTP);
			authentication = (SFTPAuthentication)ini.GetInt(section, entryNamePrefix + "Authentication", (int)SFTPAuthentication.UserName_and_password);
			keyFile = ini.GetString(section, entryNamePrefix + "KeyFile", "");
			keyFilePassword = ini.GetPackedString(section, entryNamePrefix + "KeyFilePassword", "");
			sslMode = (SslMode)ini.GetInt(section, entryNamePrefix + "SslMode", (int)SslMode.None);
			// Port is read after Type because its fallback depends on it. Type=1 with no Port
			// entry gives 22, while Type=0 or no Type entry gives 21. Moving this line above the
			// Type read would make SFTP default to 21.
			port = ini.GetInt(section, entryNamePrefix + "Port", type == ServerType.SFTP ? 22 : 21);
			startFolder = ini.GetString(section, entryNamePrefix + "StartFolder", "");
			recurseSubFolders = ini.GetBool(section, entryNamePrefix + "RecurseSubfolders", false);
			moveFiles = ini.GetBool(section, entryNamePrefix + "MoveFiles", false);
			deleteEmptySubfolders = ini.GetBool(section, entryNamePrefix + "DeleteEmptySubfolders", false);
			keepOriginalSubfolders = ini.GetBool(section, entryNamePrefix + "KeepOriginalSubfolders", true);
			includeMasks = ini.GetStringList(section, entryNamePrefix + "IncludeMask");
			excludeMasks = ini.GetStringList(section, entryNamePrefix + "ExcludeMask");
			// The entry name ExistingFileActions differs from the field name. Set writes the same
			// key, so renaming it on only one side loses the value.
			existingFileMode = (ExistingFileMode)ini.GetInt(section, entryNamePrefix + "ExistingFileActions", (int)ExistingFileMode.CreateNewFile);
		}

		public override void Set(IniFile ini, string section, string entryNamePrefix = "")
		{
			ini.SetString(section, entryNamePrefix + "HostName", hostName);
			ini.SetString(section, entryNamePrefix + "UserName", userName);
			ini.SetEncodedString(section, entryNamePrefix + "Password", password);
			ini.SetInt(section, entryNamePrefix + "Type", (int)type);
			ini.SetInt(section, entryNamePrefix + "Authentication", (int)authentication);
			ini.SetString(section, entryNamePrefix + "KeyFile", keyFile);
			ini.SetEncodedString(section, entryNamePrefix + "KeyFilePassword", keyFilePassword);
			ini.SetInt(section, entryNamePrefix + "SslMode", (int)sslMode);
			// The port is written as it stands, so a later Get reads it back and the SFTP default
			// of 22 no longer applies.
			ini.SetInt(section, entryNamePrefix + "Port", port);
			ini.SetString(section, entryNamePrefix + "StartFolder", startFolder);
			ini.SetBool(section, entryNamePrefix + "RecurseSubfolders", recurseSubFolders);
			ini.SetBool(section, entryNamePrefix + "MoveFiles", moveFiles);
			ini.SetBool(section, entryNamePrefix + "DeleteEmptySubfolders", deleteEmptySubfolders);
			ini.SetBool(section, entryNamePrefix + "KeepOriginalSubfolders", keepOriginalSubfolders);
			ini.SetStringList(section, entryNamePrefix + "IncludeMask", includeMasks);
			ini.SetStringList(section, entryNamePrefix + "ExcludeMask", excludeMasks);
			ini.SetInt(section, entryNamePrefix + "ExistingFileActions", (int)existingFileMode);
		}
	}

	/// <summary>
	/// An HTTP upload: the address and the files to send there.
	/// </summary>
	public class Tp_UploadToHttpSettings : Tp_Base
	{
		public string url = "";
		public List<string> filesToUpload;

		public override void Get(IniFile ini, string section, string entryNamePrefix = "")
		{
			url = ini.GetString(section, entryNamePrefix + "Url", "");
			// Files are kept as indexed entries under the prefix plus "F_", not as one list entry
			// like the masks.
			filesToUpload = ini.GetIndexedStrings(section, entryNamePrefix + "F_");
		}

		public override void Set(IniFile ini, string section, string entryNamePrefix = "")
		{
			ini.SetString(section, entryNamePrefix + "Url", url);
			ini.SetIndexedStrings(filesToUpload, section, entryNamePrefix + "F_");
		}
	}
}
