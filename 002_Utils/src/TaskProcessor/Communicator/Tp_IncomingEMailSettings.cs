/*
 * Holds a mailbox's connection, its message filter, and the follow-up actions for processed and
 * failed messages. It also holds one per-message action record. Tp_IncomingEMailSettings derives
 * from AuthenticationData, not Tp_Base, so its Get and Set take no prefix and it has no Clone; the
 * sign-in fields it reads and writes are inherited. Tp_EMailPostProcess works like the other
 * Tp_Base types, with one entry per field under an optional prefix.
 */
using System.Collections.Generic;
using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// A mailbox to read messages from (POP3 or IMAP), the filter for the messages to take, and
	/// what to do with them afterwards. The entry names are those the settings list writes
	/// (Tp_DataStructExtender); passwords are stored encoded.
	/// </summary>
	public class Tp_IncomingEMailSettings : AuthenticationData
	{
		public enum Type { POP3 = 0, IMAP = 1 }
		/// <summary>
		/// None is -1, so 0 is Delete. Both default(PostProcessAction) and an entry holding 0 mean
		/// Delete, and the action fields are set to None explicitly.
		/// </summary>
		public enum PostProcessAction { None = -1, Delete = 0, Move = 1 }

		public string address = "";
		public Type serverType = Type.IMAP;
		public string server = "";
		/// <summary>
		/// 993 suits the default IMAP type. Unlike the FTP settings, Get does not change the port
		/// fallback by server type.
		/// </summary>
		public int port = 993;
		public SslMode sslMode = SslMode.Auto;
		public string startFolder = "INBOX";

		public string from = "";
		public string subject = "";
		public List<string> hasTheWords;
		public List<string> doesntHaveWords;
		public bool getOnlyUnreadMessages = true;
		/// <summary>How far back messages are taken, in ticks (the settings list edits days).</summary>
		public long arrivedSince = System.TimeSpan.FromDays(7).Ticks;
		/// <summary>1 with attachments only, 0 without, -1 either.</summary>
		public int hasAttachment = -1;

		public PostProcessAction processedFilesAction = PostProcessAction.None;
		public bool processedMarkAsRead = true;
		public string processedFolder = "";
		public PostProcessAction failedFilesAction = PostProcessAction.None;
		public bool failedMarkAsRead;
		public string failedFolder = "";

		public static Tp_IncomingEMailSettings FromIni(IniFile ini, string section)
		{
			var rv = new Tp_IncomingEMailSettings();
			rv.Get(ini, section);
			return rv;
		}

		public void Get(IniFile ini, string section)
		{
			// Most entries fall back to the field's current value. On a new object the
			// initializers apply, and on an existing one a missing entry keeps what it had.
			address = ini.GetString(section, "Address", address);
			serverType = (Type)ini.GetInt(section, "ServerType", (int)serverType);
			server = ini.GetString(section, "Server", server);
			port = ini.GetInt(section, "Port", port);
			sslMode = (SslMode)ini.GetInt(section, "SslMode", (int)sslMode);
			startFolder = ini.GetString(section, "StartFolder", startFolder);
			// The sign-in entries fall back to fixed values instead, so a missing entry clears
			// them even on an existing object.
			authentication = (Authentication)ini.GetInt(section, "Authentication", (int)Authentication.UserNameAndPassword);
			userName = ini.GetString(section, "UserName", "");
			password = ini.GetPackedString(section, "Password", "");
			clientId = ini.GetString(section, "ClientId", "");
			clientSecretValue = ini.GetString(section, "ClientSecretValue", "");
			tenantId = ini.GetString(section, "TenantId", "");
			from = ini.GetString(section, "From", from);
			subject = ini.GetString(section, "Subject", subject);
			// The word lists are read with no fallback, so whatever GetStringList returns for a
			// missing entry replaces the current list.
			hasTheWords = ini.GetStringList(section, "HasTheWords");
			doesntHaveWords = ini.GetStringList(section, "DoesntHaveWords");
			getOnlyUnreadMessages = ini.GetBool(section, "GetOnlyUnreadMessages", getOnlyUnreadMessages);
			// This is kept in a long entry. The default of 7 days is 6,048,000,000,000 ticks (7 ×
			// 86,400 s × 10,000,000), far beyond the int range.
			arrivedSince = ini.GetLong(section, "ArrivedSince", arrivedSince);
			hasAttachment = ini.GetInt(section, "HasAttachment", hasAttachment);
			processedFilesAction = (PostProcessAction)ini.GetInt(section, "ProcessedFilesAction", (int)processedFilesAction);
			processedMarkAsRead = ini.GetBool(section, "ProcessedMarkAsRead", processedMarkAsRead);
			processedFolder = ini.GetString(section, "ProcessedFolder", processedFolder);
			failedFilesAction = (PostProcessAction)ini.GetInt(section, "FailedFilesAction", (int)failedFilesAction);
			failedMarkAsRead = ini.GetBool(section, "FailedMarkAsRead", failedMarkAsRead);
			failedFolder = ini.GetString(section, "FailedFolder", failedFolder);
		}

		public void Set(IniFile ini, string section)
		{
			// Set writes every field, including empty strings and the lists, under the same keys
			// Get reads.
			ini.SetString(section, "Address", address);
			ini.SetInt(section, "ServerType", (int)serverType);
			ini.SetString(section, "Server", server);
			ini.SetInt(section, "Port", port);
			ini.SetInt(section, "SslMode", (int)sslMode);
			ini.SetString(section, "StartFolder", startFolder);
			ini.SetInt(section, "Authentication", (int)authentication);
			ini.SetString(section, "UserName", userName);
			ini.SetEncodedString(section, "Password", password);
			ini.SetString(section, "ClientId", clientId);
			ini.SetString(section, "ClientSecretValue", clientSecretValue);
			ini.SetString(section, "TenantId", tenantId);
			ini.SetString(section, "From", from);
			ini.SetString(section, "Subject", subject);
			ini.SetStringList(section, "HasTheWords", hasTheWords);
			ini.SetStringList(section, "DoesntHaveWords", doesntHaveWords);
			ini.SetBool(section, "GetOnlyUnreadMessages", getOnlyUnreadMessages);
			ini.SetLong(section, "ArrivedSince", arrivedSince);
			ini.SetInt(section, "HasAttachment", hasAttachment);
			ini.SetInt(section, "ProcessedFilesAction", (int)processedFilesAction);
			ini.SetBool(section, "ProcessedMarkAsRead", processedMarkAsRead);
			ini.SetString(section, "ProcessedFolder", processedFolder);
			ini.SetInt(section, "FailedFilesAction", (int)failedFilesAction);
			ini.SetBool(section, "FailedMarkAsRead", failedMarkAsRead);
			ini.SetString(section, "FailedFolder", failedFolder);
		}
	}

	/// <summary>
	/// What to do with one message after it was processed (sent as section M_n).
	/// </summary>
	public class Tp_EMailPostProcess : Tp_Base
	{
		public string uid = "";
		public Tp_IncomingEMailSettings.PostProcessAction action = Tp_IncomingEMailSettings.PostProcessAction.None;
		public bool markAsRead;
		public string folder = "";

		/// <summary>
		/// This is true only with no action and no mark-as-read. For example, action None with
		/// markAsRead true returns false.
		/// </summary>
		public bool NothingToDo() => action == Tp_IncomingEMailSettings.PostProcessAction.None && !markAsRead;

		public static Tp_EMailPostProcess FromIni(IniFile ini, string section)
		{
			var rv = new Tp_EMailPostProcess();
			rv.Get(ini, section);
			return rv;
		}

		public override void Get(IniFile ini, string section, string entryNamePrefix = "")
		{
			// Unlike the mailbox settings, each entry here falls back to a fixed default, so Get
			// fully replaces uid, action, markAsRead and folder.
			uid = ini.GetString(section, entryNamePrefix + "UID", "");
			action = (Tp_IncomingEMailSettings.PostProcessAction)ini.GetInt(section, entryNamePrefix + "Action", (int)Tp_IncomingEMailSettings.PostProcessAction.None);
			markAsRead = ini.GetBool(section, entryNamePrefix + "MarkAsRead", false);
			folder = ini.GetString(section, entryNamePrefix + "Folder", "");
		}

		public override void Set(IniFile ini, string section, string entryNamePrefix = "")
		{
			ini.SetString(section, entryNamePrefix + "UID", uid);
			ini.SetInt(section, entryNamePrefix + "Action", (int)action);
			ini.SetBool(section, entryNamePrefix + "MarkAsRead", markAsRead);
			ini.SetString(section, entryNamePrefix + "Folder", folder);
		}
	}
}
