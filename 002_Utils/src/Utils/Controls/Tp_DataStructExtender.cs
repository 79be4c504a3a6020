/*
 * Turns settings objects into rows of a PropertyItemList property grid. Each Set extension reads
 * the current values of one Tp_* settings type and adds editors keyed by INI section and entry
 * name, with a label, the current value and a default. Choice editors take lists of (label, value)
 * tuples, in which a "---" row with a negative value serves as a separator, as in Dict2IniUIList,
 * Tp_Scale and GetCodepagesList. Several Set methods make later rows depend on an "Enabled"
 * checkbox, some of them through lst.Last(), so rows must be added in the order shown. The
 * cover-page helper builds a self-modifying combo box: its build, selection and save callbacks and
 * _onListSelectionChanged all share one item layout, with a fixed five-item tail and "*"-tagged
 * file items.
 */
namespace Utils.Controls
{
	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Linq;
	using System.Runtime.InteropServices;
	using System.Text;
	using System.Windows;
	using System.Windows.Controls;
	using Utils.Gfx;
	using Utils.Localization;
	using Microsoft.Win32;
	using TaskProcessor.Communicator;

	/// <summary>
	/// Stateless extension methods; the only captured state lives in the cover-page callbacks
	/// created by AddCoverPageTemplate.
	/// </summary>
	public static class Tp_DataStructExtender
	{
		/// <summary>
		/// Creates list of Tuples sorted alphabetically.
		/// <para>List will be padded with line "---", (-666) if needed.</para>
		/// </summary>
		public static List<Tuple<string, int>> Dict2IniUIList(this Dictionary<int, string> from, int? exclude = null)
		{
			// Each entry is flipped to (text, key), so the text is what the list shows and the key
			// is the value stored.
			var l = new List<Tuple<string, int>>();
			foreach (var i in from)
			{
				// At most one key can be excluded; with exclude null every entry is kept.
				if (exclude.HasValue && exclude == i.Key) continue;
				l.Add(new Tuple<string, int>(i.Value, i.Key));
			}
			// When either key is negative, EnumCompare orders by absolute key value; otherwise it
			// orders by text. Example: {-1:"Default", 3:"Beta", 5:"Alpha"} sorts to Default,
			// Alpha, Beta, since 1 − 3 and 1 − 5 are negative and Alpha precedes Beta by text.
			l = l.OrderBy(x => x, new EnumCompare()).ToList();
			
			// The scan inserts a separator at the first point where a negative-keyed row is
			// followed by a non-negative one. Continuing the example, the result is Default, ---,
			// Alpha, Beta. With no negative rows, or with negative rows only at the end, nothing
			// is inserted.
			var previousIsNegative = false;
			for (int i = 0; i < l.Count; i++)
			{
				if (previousIsNegative && l[i].Item2 > -1)
				{
					// The break means at most one separator row is added, even if negative and
					// non-negative rows alternate more than once.
					l.Insert(i, new Tuple<string, int>("---", -666));
					break;
				}

				previousIsNegative = l[i].Item2 < 0;
			}

			return l;
		}
        
		#region Helper class
		
		/// <summary>
		/// Comparer used only by Dict2IniUIList to order the (text, key) rows.
		/// </summary>
		class EnumCompare : IComparer<Tuple<string, int>>
        {
			public int Compare(Tuple<string, int> a, Tuple<string, int> b)
			{
				if (a.Item2 < 0 || b.Item2 < 0)
				{
					// The difference of absolute values is negative, zero or positive, as
					// IComparer requires. For example, (-1, 3) gives −2, so the -1 row comes
					// first. A negative key against a non-negative one is compared by number,
					// never by text.
					return Math.Abs(a.Item2) - Math.Abs(b.Item2);
				}
				else return a.Item1.CompareTo(b.Item1);
			}
        }
		#endregion Helper class
		
		public static FontPickerItem Set(this Tp_Font f, PropertyItemList lst, string groupName, string section, string entryNamePrefix, string displayName, Tp_Font defFont)
		{
			// The font weight is reduced to a bold flag: any weight above FW.NORMAL shows as bold.
			// The entry name is prefix + "Font", and a null displayName falls back to the
			// localized "Font".
			return lst.AddFontPicker(groupName, section, entryNamePrefix + "Font", displayName ?? T._("Font"), f.family, f.size, f.weight > FW.NORMAL, f.italic, f.underline, f.color, defFont, f.charSet);
		}

		public static void Set(this Tp_PagesCollage p, PropertyItemList lst, string groupName, string section, string entryNamePrefix, object userData = null)
		{
			// The collage settings are first written into a new IniFile under this section and
			// prefix. The custom dialog then receives that IniFile, not p. The row itself gets a
			// null entry name.
			IniFile ini = new IniFile();
			p.Set(ini, section, entryNamePrefix);
			lst.AddCustomDialogPicker(groupName, section, null, T._("Multiple pages per sheet"), new CustomDialogData<MultiplePagesPerSheet_PickerControl>(ini, section, userData));
		}

		public static BoolItem Set(this Tp_TextWatermark p, PropertyItemList lst, string groupName, string section, string entryNamePrefix, Tp_TextWatermark defaultWatermark)
		{
			// The checkbox defaults to false. It is returned so callers can attach more dependent
			// rows to it.
			var cb = lst.AddBool(groupName, section, entryNamePrefix + "Enabled", T._("Text watermark enabled"), p.enabled, false);
			cb.HelpTooltip = T._("Enable text watermark. You can modify the watermark using \"Text watermark settings\"");
			var wp = lst.AddTextWatermarkPicker(groupName, section, entryNamePrefix, T._("Text watermark settings"), p, defaultWatermark);
			wp.HelpTooltip = T._("Configure text watermark. By default, it is set to \"{srcfilepageno}\" – a macro that adds page number to every page");
			// lst.Last() is read right after the picker is added, so it is expected to be that
			// picker. Adding any row in between would make the wrong row depend on the checkbox.
			cb.AddDependencyItem(lst.Last());
			// The embed-font checkbox is made dependent too, by the lst.Last() call right after
			// it.
			lst.AddBool(groupName, section, entryNamePrefix + "EmbedFont", entryNamePrefix + T._("Embed font"), p.embedFont, false);
			cb.AddDependencyItem(lst.Last());
			return cb;
		}

		public static void Set(this Tp_ImageWatermark p, PropertyItemList lst, string groupName, string section, string entryNamePrefix)
		{
			// Same pattern as the text watermark: an enabled checkbox defaulting to false, then a
			// picker that depends on it.
			var cb = lst.AddBool(groupName, section, entryNamePrefix + "Enabled", entryNamePrefix + T._("Enabled"), p.enabled, false);
			cb.HelpTooltip = T._("Enable image watermark. You can modify the watermark using \"Image watermark settings\"");
			var wp = lst.AddImageWatermarkPicker(groupName, section, entryNamePrefix, T._("Image watermark settings"), p);
			wp.HelpTooltip = T._("Configure image watermark");
			// This relies on the picker being the last row added, as in the text watermark method.
			cb.AddDependencyItem(lst.Last());
		}

		public static void Set(this Tp_WhatToDoWithExistingAttachments wtd, PropertyItemList lst, string groupName, string section, string entryNamePrefix)
		{
            // 0, 1 and 2 are the stored action numbers. The row default is 0 ("Ignore"). The entry
            // name comes from ActionEntryName, and a null group is passed.
            var list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>("Ignore", 0),
				new Tuple<string, int>("Keep", 1),
				new Tuple<string, int>("Delete all", 2),
			};
			var uic = lst.AddListBox(null, section, Tp_WhatToDoWithExistingAttachments.ActionEntryName, T._("What to do with existing attachments"), (int)wtd.action, 0, list);
			uic.HelpTooltip = T._("Choose an action if the source file has attachment(s) (e.g., PDF, EML, MSG): \"Ignore\", \"Keep\", or \"Delete all\"");
		}
        
		public static void Set(this Tp_RotatePages rot, PropertyItemList lst, string groupName, string section, string entryNamePrefix = null)
		{
			// PageRange does not use entryNamePrefix, but Angle and RotationClockwise do. A null
			// prefix concatenates as an empty string, giving "Angle". The defaults are "all", 0
			// and clockwise true.
			lst.AddPageRangePicker(groupName, section, "PageRange", T._("Page range"), rot.pageRange, "all");
			lst.AddInt(groupName, section, entryNamePrefix + "Angle", T._("Angle"), rot.angle, 0);
			lst.AddBool(groupName, section, entryNamePrefix + "RotationClockwise", T._("Clockwise"), rot.rotationClockwise, true);
		}
        
		public static void Set(this Tp_Scale s, PropertyItemList lst, string groupName, string section, Measurement.LengthUnit[] neededUnits = null)
		{
			lst.AddPageRangePicker(groupName, section, "PageRange", T._("Page range"), s.pageRange, "all");
			var list = new List<Tuple<string, int>>();
			// FitMode values are listed in declaration order. A value not handled by the switch
			// still appears, with an empty label.
			foreach (FitMode item in Enum.GetValues(typeof(FitMode)))
			{
				var name = "";
				switch (item)
				{
					case FitMode.FitInSize: name = T._("Fit in rectangle"); break;
					case FitMode.Thumbnail: name = T._("Thumbnail (fit rectangle and fill color)"); break;
					case FitMode.FitWidth: name = T._("Fit width"); break;
					case FitMode.FitHeight: name = T._("Fit height"); break;
					case FitMode.FillInSize: name = T._("Fill in rectangle"); break;
					case FitMode.None_or_Stretch:
						// A "---" row with value -2 goes just before Stretch, setting it apart
						// from the modes that keep proportions.
						list.Add(new Tuple<string, int>("---", -2));
						name = T._("Stretch (does not keep proportions)");
						break;
				}
				list.Add(new Tuple<string, int>(name, (int)item));
			}
			lst.AddListBox(groupName, section, "FitMode", T._("Fit mode"), (int)s.fitMode, (int)s.def_fitMode, list);
			// Width and Height share the "Size" entry; SaveIndex 0 (the default) and 1 pick each
			// value's slot in it.
			lst.AddFloat(groupName, section, "Size", T._("Width"), s.width);
			lst.AddFloat(groupName, section, "Size", T._("Height"), s.height).SaveIndex = 1;
			// When the last row is a LongItem, it also gets SaveIndex 1.
			var l = lst.Last() as LongItem;
			if (l != null) l.SaveIndex = 1;
			lst.AddFloat(groupName, section, "Dpi", T._("DPI"), s.dpi);
			list = new List<Tuple<string, int>>();
			// A null or empty unit array falls back to Pixel and Percent. Only the listed units
			// are offered.
			if (neededUnits.IsNullOrEmpty()) neededUnits = new[] { Measurement.LengthUnit.Pixel, Measurement.LengthUnit.Percent };
			foreach (var i in neededUnits)
			{
				list.Add(new Tuple<string, int>(i.GetNameOf_MeasurementUnit(), (int)i));
			}
			lst.AddListBox(groupName, section, "Units", T._("Units"), (int)s.units, (int)s.def_units, list);
			lst.AddBool(groupName, section, "Nozoom", T._("Don't zoom, if image smaller"), s.nozoom, false);
            list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("Nearest neighbor"), (int)ScaleType.NearestNeighbor),
				new Tuple<string, int>(T._("Bilinear"), (int)ScaleType.Bilinear),
				new Tuple<string, int>(T._("Bicubic"), (int)ScaleType.Bicubic),
				new Tuple<string, int>(T._("Lanczos"), (int)ScaleType.Lanczos)
			};
			// The scale-method row defaults to the value 1.
			lst.AddListBox(groupName, section, "ScaleType", T._("Scale method"), (int)s.scaleType, 1, list);

            list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("Left/Top"), (int)FitAlignment.Left_Top),
				new Tuple<string, int>(T._("Center"), (int)FitAlignment.Center),
				new Tuple<string, int>(T._("Rignt/Bottom"), (int)FitAlignment.Right_Bottom),
			};
			lst.AddListBox(groupName, section, "FitAlign", T._("Fit alignment"), (int)s.fitAlign, 0, list);
			// The fill color defaults to the literal 0xFFFFFFFF.
			lst.AddColorPicker(groupName, section, "FillColor", T._("Fill color"), s.fillColor, 0xFFFFFFFF);
		}
        
		public static void Set(this Tp_CropSizeto s, PropertyItemList lst, string groupName, string section, Measurement.LengthUnit[] neededUnits = null)
		{
			lst.AddPageRangePicker(groupName, section, "PageRange", T._("Page range"), s.pageRange, "all");
			// Left, Top, Width and Height share the "Rect" entry with SaveIndex 0 to 3, so the
			// entry holds them in that order.
			lst.AddFloat(groupName, section, "Rect", T._("Left"), s.left);
			lst.AddFloat(groupName, section, "Rect", T._("Top"), s.top).SaveIndex = 1;
			lst.AddFloat(groupName, section, "Rect", T._("Width"), s.width).SaveIndex = 2;
			lst.AddFloat(groupName, section, "Rect", T._("Height"), s.height).SaveIndex = 3;
			lst.AddFloat(groupName, section, "Dpi", T._("DPI"), s.dpi);
			var list = new List<Tuple<string, int>>();
			// Same unit fallback as Tp_Scale: Pixel and Percent when none are given.
			if (neededUnits.IsNullOrEmpty()) neededUnits = new[] { Measurement.LengthUnit.Pixel, Measurement.LengthUnit.Percent };
			foreach (var i in neededUnits)
			{
				list.Add(new Tuple<string, int>(i.GetNameOf_MeasurementUnit(), (int)i));
			}
			lst.AddListBox(groupName, section, "Units", T._("Units"), (int)s.units, (int)s.def_units, list);
			// Margins mode defaults to true.
			lst.AddBool(groupName, section, "MarginsMode", T._("Margins mode"), s.marginsMode, true);
			lst.AddColorPicker(groupName, section, "BackgroundColor", T._("Background color"), s.backgroundColor, Rgb.RGBA32_2_RGBA64(0xFFFFFFFF));
		}
        
		public static void Set(this Tp_FtpSettings ftp, PropertyItemList lst, string groupName, string section)
		{
			// The protocol, authentication, TLS and existing-file list boxes below pass null as
			// their default.
			lst.AddString(groupName, section, "HostName", T._("Host name"), ftp.hostName);
			lst.AddString(groupName, section, "UserName", T._("User name"), ftp.userName);
			lst.AddPasswordEdit(groupName, section, "Password", T._("Password"), ftp.password);
			lst.AddSeparator(groupName);
			var list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("FTP - File Transfer Protocol"), (int)Tp_FtpSettings.ServerType.FTP),
				new Tuple<string, int>(T._("SFTP - SSH File Transfer Protocol"), (int)Tp_FtpSettings.ServerType.SFTP),
			};
			lst.AddListBox(groupName, section, "Type", T._("Protocol type"), (int)ftp.type, null, list);
			list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("Username and password"), (int)Tp_FtpSettings.SFTPAuthentication.UserName_and_password),
				new Tuple<string, int>(T._("Username, password and SSH private key file"), (int)Tp_FtpSettings.SFTPAuthentication.UserName_password_and_SSH_private_key_file),
				new Tuple<string, int>(T._("Username and SSH private key file"), (int)Tp_FtpSettings.SFTPAuthentication.UserName_and_SSH_private_key_file),
			};
			// These choices are labelled for SFTP. The key file and key password rows follow.
			lst.AddListBox(groupName, section, "Authentication", T._("SFTP authentication"), (int)ftp.authentication, null, list);
			lst.AddFilePicker(groupName, section, "KeyFile", T._("SFTP SSH Key filepath"), ftp.keyFile);
			lst.AddPasswordEdit(groupName, section, "KeyFilePassword", T._("SFTP Key file password"), ftp.keyFilePassword);
			list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("None"), (int)SslMode.None),
				new Tuple<string, int>(T._("Implicit (port 990)"), (int)SslMode.Implicit),
				new Tuple<string, int>(T._("Explicit"), (int)SslMode.Explicit),
			};
			// The FTP TLS list offers None, Implicit and Explicit, with no Auto row, unlike the
			// email and SMTP lists.
			lst.AddListBox(groupName, section, "SslMode", T._("TLS/SSL mode"), (int)ftp.sslMode, null, list);
			lst.AddInt(groupName, section, "Port", T._("Port"), ftp.port);
			lst.AddSeparator(groupName);
			lst.AddString(groupName, section, "StartFolder", T._("Start folder"), ftp.startFolder);
			lst.AddBool(groupName, section, "RecurseSubfolders", T._("Recurse subfolders"), ftp.recurseSubFolders);
			lst.AddBool(groupName, section, "MoveFiles", T._("Move files"), ftp.moveFiles);
			// Only this checkbox sets a help tooltip, on the item that AddBool returns.
			lst.AddBool(groupName, section, "DeleteEmptySubfolders", T._("Delete empty subfolders"), ftp.deleteEmptySubfolders, false)
				.HelpTooltip = T._("Delete unused empty subfolders from FTP");
			lst.AddBool(groupName, section, "KeepOriginalSubfolders", T._("Keep original sub folders structure"), ftp.keepOriginalSubfolders, true);
			lst.AddTextEditorPicker(groupName, section, "IncludeMask", T._("Include mask"), ftp.includeMasks);
			lst.AddTextEditorPicker(groupName, section, "ExcludeMask", T._("Exclude mask"), ftp.excludeMasks);
			// The choices come from the ExistingFileMode enum, labelled through
			// LocalizedEnums.GetNameOf_ExistingFileMode.
			lst.AddListBox(groupName, section, "ExistingFileActions", T._("Existing file action"), (int)ftp.existingFileMode, null, LocalizedEnums.NamesOf<ExistingFileMode>(LocalizedEnums.GetNameOf_ExistingFileMode));
		}

		public static void Set(this Tp_IncomingEMailSettings ims, PropertyItemList lst, string section)
		{
			// This Set picks its own group names instead of taking one. Its rows fall under Server
			// information, OAuth20, Input filter and the two message-result groups.
			var groupName = T._("Server information");
			lst.AddString(groupName, section, "Address", T._("Email address"), ims.address);
			lst.AddListBox(groupName, section, "ServerType", T._("Account type"), (int)ims.serverType, null,
				new List<Tuple<string, int>>
				{
					new Tuple<string, int>("POP3", (int)Tp_IncomingEMailSettings.Type.POP3),
					new Tuple<string, int>("IMAP", (int)Tp_IncomingEMailSettings.Type.IMAP),
				});
			lst.AddInt(groupName, section, "Port", T._("Port"), ims.port);
			lst.AddListBox(groupName, section, "SslMode", T._("TLS/SSL mode"), (int)ims.sslMode, null,
				new List<Tuple<string, int>>
				{
					new Tuple<string, int>(T._("None"), (int)SslMode.None),
					new Tuple<string, int>(T._("Implicit"), (int)SslMode.Implicit),
					new Tuple<string, int>(T._("Explicit"), (int)SslMode.Explicit),
					new Tuple<string, int>(T._("Auto"), (int)SslMode.Auto),
				});
			lst.AddString(groupName, section, "Server", T._("Incoming server"), ims.server);
			lst.AddListBox(groupName, section, "Authentication", T._("Authentication"), (int)ims.authentication, null,
				new List<Tuple<string, int>>
				{
					new Tuple<string, int>(T._("Username and password"), (int)Tp_IncomingEMailSettings.Authentication.UserNameAndPassword),
					new Tuple<string, int>(T._("OAuth20"), (int)Tp_IncomingEMailSettings.Authentication.OAuth20),
				});
			lst.AddString(groupName, section, "UserName", T._("User name"), ims.userName);
			lst.AddPasswordEdit(groupName, section, "Password", T._("Password"), ims.password);
			lst.AddString(groupName, section, "StartFolder", T._("Start folder"), ims.startFolder);

			// The "OAuth20" group name is used as is, not passed through T._.
			groupName = "OAuth20";
			lst.AddString(groupName, section, "ClientId", T._("Client id"), ims.clientId);
			lst.AddString(groupName, section, "ClientSecretValue", T._("Client secret value"), ims.clientSecretValue);
			lst.AddString(groupName, section, "TenantId", T._("Tenant id"), ims.tenantId);

			groupName = T._("Input filter");
			lst.AddString(groupName, section, "From", T._("From"), ims.from);
			lst.AddString(groupName, section, "Subject", T._("Subject"), ims.subject);
			lst.AddTextEditorPicker(groupName, section, "HasTheWords", T._("Has the words"), ims.hasTheWords);
			lst.AddTextEditorPicker(groupName, section, "DoesntHaveWords", T._("Doesn't have"), ims.doesntHaveWords);
			lst.AddBool(groupName, section, "GetOnlyUnreadMessages", T._("Get only unread messages"), ims.getOnlyUnreadMessages);
			// The value is stored in ticks but edited in whole days. Ticks are turned into
			// TotalDays and cast to long, which truncates: 1.5 days shows as 1. The range is 1 to
			// 32000 days in steps of 1.
			var since = lst.AddLongUpDown(groupName, section, "ArrivedSince", T._("Date within"), (long)TimeSpan.FromTicks(ims.arrivedSince).TotalDays, null, 1, 32000, 1, "{0} day(s)");
			// The edited day count is turned back into ticks. For example, 7 days gives 7 ×
			// 864,000,000,000 = 6,048,000,000,000 ticks.
			since.ValueConverter = item => (decimal)TimeSpan.FromDays((double)(item as UpDownItem).Value).Ticks;
			// 1 and 0 require or exclude attachments; -1 means either.
			lst.AddListBox(groupName, section, "HasAttachment", T._("Has attachment"), (int)ims.hasAttachment, null, new List<Tuple<string, int>>
				{
					new Tuple<string, int>("Yes", 1),
					new Tuple<string, int>("No", 0),
					new Tuple<string, int>("Doesn't matter", -1),
				});
			groupName = T._("Successfully processed messages");
			// -1 is no action, 0 deletes and 1 moves to ProcessedFolder. The label limits moving
			// to IMAP.
			lst.AddListBox(groupName, section, "ProcessedFilesAction", T._("Action"), (int)ims.processedFilesAction, null,
				new List<Tuple<string, int>>
				{
					new Tuple<string, int>("None", -1),
					new Tuple<string, int>("Delete", 0),
					new Tuple<string, int>("Move to server folder (For IMAP only)", 1),
				});
			lst.AddBool(groupName, section, "ProcessedMarkAsRead", T._("Mark as read"), ims.processedMarkAsRead);
			lst.AddString(groupName, section, "ProcessedFolder", T._("Move to server folder"), ims.processedFolder);

			groupName = T._("Messages that failed to process");
			// Same value scheme as for processed messages, applied to failed ones and
			// FailedFolder.
			lst.AddListBox(groupName, section, "FailedFilesAction", T._("Action"), (int)ims.failedFilesAction, null,
				new List<Tuple<string, int>>
				{
					new Tuple<string, int>("None", -1),
					new Tuple<string, int>("Delete", 0),
					new Tuple<string, int>("Move to server folder (For IMAP only)", 1),
				});
			lst.AddBool(groupName, section, "FailedMarkAsRead", T._("Mark as read"), ims.failedMarkAsRead);
			lst.AddString(groupName, section, "FailedFolder", T._("Move to server folder"), ims.failedFolder);
		}
        
		public static void Set(this Tp_SMTPServerSettings smtp, PropertyItemList lst, string groupName, string section)
		{
			// The local timeout is the up-down default of 1. Edits are limited to 1 to 60 minutes
			// in 0.5 steps.
			var timeout = 1;
			lst.AddString(groupName, section, "Server", T._("SMTP server"), smtp.server);
			var list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("None"), (int)Tp_SMTPServerSettings.Authentication.NoAuth),
				new Tuple<string, int>(T._("Username and password"), (int)Tp_SMTPServerSettings.Authentication.UserNameAndPassword),
			};
			lst.AddListBox(groupName, section, "Authentication", T._("Authentication"), (int)smtp.authentication, null, list);
			lst.AddInt(groupName, section, "Port", T._("Port"), smtp.port);
			list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("None"), (int)SslMode.None),
				new Tuple<string, int>(T._("Implicit"), (int)SslMode.Implicit),
				new Tuple<string, int>(T._("Explicit"), (int)SslMode.Explicit),
				new Tuple<string, int>(T._("Auto"), (int)SslMode.Auto),
			};
			lst.AddListBox(groupName, section, "SslMode", T._("TLS/SSL mode"), (int)smtp.sslMode, null, list);
			lst.AddFloatUpDown(groupName, section, "Timeout", T._("Timeout"), smtp.timeout, timeout, 1, 60, 0.5m, "{0} min");
			lst.AddString(groupName, section, "UserName", T._("User name"), smtp.userName);
			lst.AddPasswordEdit(groupName, section, "Password", T._("Password"), smtp.password);
			lst.AddString(groupName, section, "FromAddress", T._("From address"), smtp.fromAddress);
			lst.AddString(groupName, section, "Person", T._("Person"), smtp.person);
			lst.AddString(groupName, section, "ToAddress", T._("To address"), smtp.toAddress);
			lst.AddString(groupName, section, "ReplyToAddress", T._("Reply to address"), smtp.replyToAddress);
			lst.AddString(groupName, section, "Subject", T._("Subject"), smtp.subject);
			lst.AddPlainTextEditorPicker(groupName, section, "Body", T._("Body"), smtp.body);
		}
		
		public static void Set(this Tp_PrinterLoadBalancing plb, PropertyItemList lst, string groupName, string section)
		{
			// Entry names are built from the field names through CapitalizeFirst.
			var ebi = lst.AddBool(groupName, section, "enabled".CapitalizeFirst(), T._("Enabled"), plb.enabled, false);
			ebi.HelpTooltip = T._("Printer load balancing distributes the printing workload among two or more printers. When enabled, it automatically sends documents to the least busy printer. For systems with multiple printers, this feature efficiently manages sending print jobs across available devices. The system prioritizes printers as follows:\n\n• The least loaded printer\n• If printer load is equal, then each least loaded printer is chosen in turn sequentially \n\nTo apply printer load balancing, enable this feature and select a range of printers in the printer selection box on the program's main window.");
			
			// In this list, 0 is round robin and 1 is least loaded, which is the default.
			var algBi = lst.AddListBox(groupName, section, "algorithm".CapitalizeFirst(), T._("Algorithm"), (int)plb.algorithm, 1, new List<Tuple<string, int>> { new Tuple<string, int>("Sequential printing (Round robin)", 0), new Tuple<string, int>("Least loaded printer", 1) });
			algBi.HelpTooltip = T._("Select the algorithm of \"Printer load balancing\" – how the printer will be selected: \"Round robin\", \"Least loaded printer\"");
			// The algorithm, multi-select and save-settings rows all depend on the enabled
			// checkbox, through the items that AddListBox and AddBool return.
			ebi.AddDependencyItem(algBi);
						
			var atsmsBi = lst.AddBool(groupName, section, "allowTheSamePrinterMultipleSelect".CapitalizeFirst(), T._("Allow the same printer to be selected multiple times"), plb.allowTheSamePrinterMultipleSelect, false);
			ebi.AddDependencyItem(atsmsBi);
						
			var spsBi = lst.AddBool(groupName, section, "savePrinterSettings".CapitalizeFirst(), T._("Save printer settings"), plb.savePrinterSettings, false);
			ebi.AddDependencyItem(spsBi);
		}
		
		#region CP
		public static List<Tuple<string, int>> GetCodepagesList()
		{
			// The list starts with Default (-1) and a "---" separator (-2). Both values are
			// negative, so they cannot clash with a real code page.
			var list = new List<Tuple<string, int>>
			{
				new Tuple<string, int>(T._("Default"), -1),
				new Tuple<string, int>("---", -2),
			};
			// Every encoding from Encoding.GetEncodings, sorted by display name. The label is the
			// code page, a tab, then the name; the value is the code page.
			var el = Encoding.GetEncodings().ToArray().OrderBy(x => x.DisplayName);
			foreach (var ei in el)
			{
				list.Add(new Tuple<string, int>($"{ei.CodePage}\t{ei.DisplayName}", ei.CodePage));
			}
			return list;
		}
		#endregion
		
		#region Cover page
		/// <summary>
		/// The callbacks capture choices, selectedValue, parentWindow and designerName, and share
		/// the smlb list layout with _onListSelectionChanged.
		/// </summary>
		public static SelfModifyingListTextItem AddCoverPageTemplate(this PropertyItemList lst, string groupName, string section, string name, string displayName, string selectedValue, string defaultValue, List<string> choices, Window parentWindow, string designerName = null)
		{
			return lst.AddSelfModifyingListBox(groupName, section, name, displayName,
				smlb => 
				{
					// Named choices get no Tag, which tells the save callback to store them
					// without a "*" prefix. Selected and default items are found by exact text
					// match.
					if (choices != null) foreach (var item in choices)
						{
							var cbi = new ComboBoxItem { Content = item };
							smlb.ListNames.Add(cbi);
							if (item == selectedValue) smlb.SelectedValue = cbi;
							if (item == defaultValue) smlb.DefaultValue = cbi;
						}
					// A leading "*" marks a file path rather than a named choice. It gets its own
					// "*"-tagged item after a visible separator and is selected. selectedValue
					// must not be null, since StartsWith is called on it.
					if (selectedValue.StartsWith("*"))
					{
						var sep = new Separator { Tag = "1" };
						smlb.ListNames.Add(sep);
						var cbi = new ComboBoxItem { Content = selectedValue.TrimStart('*'), Tag = "*" };
						smlb.ListNames.Add(cbi);
						smlb.SelectedValue = cbi;
					}
					else
					{
						// Without a file path, the Tag "1" separator is still added but collapsed.
						// _onListSelectionChanged makes it visible once a file item exists.
						var sep = new Separator { Visibility = Visibility.Collapsed, Tag = "1" };
						smlb.ListNames.Add(sep);
					}
					// From here on come the fixed five tail items: separator, browse, separator,
					// designer and a disabled 3-pixel spacer. _onListSelectionChanged inserts at
					// Count − 5 and depends on this count.
					smlb.ListNames.Add(new Separator());
					smlb.ListNames.Add(new ComboBoxItem { Content = T._("-Browse for file-"), Tag = "brw" });
					smlb.ListNames.Add(new Separator());
					if (designerName.IsNullOrEmpty()) designerName = T._("-Open Cover page Designer-");
					smlb.ListNames.Add(new ComboBoxItem { Content = designerName, Tag = "cpd" });
					smlb.ListNames.Add(new ComboBoxItem { Height = 3, IsEnabled = false });
				},
				(object itemTag, SelfModifyingListTextItem smlb) => // onListSelectionChanged
				{
					// Only string tags trigger an action. Any other tag, or none, falls through to
					// return true.
					var t = itemTag as string;
					if (t != null)
					{
						if (t == "brw")
						{
							// CheckFileExists is false, so a path that does not exist yet can also
							// be chosen.
							var sfd = new OpenFileDialog { Title = T._("Select file for printing as service page"), CheckFileExists = false };
							// Cancelling the dialog returns false and adds nothing.
							if (sfd.ShowDialog(parentWindow).GetValueOrDefault())
							{
								_onListSelectionChanged(sfd.FileName, smlb);
								return true;
							}
							else return false;
						}
						else if (t == "cpd")
						{
							// The designer opens modally, owned by parentWindow. Its Filepath is
							// offered only if that file exists and the user answers Yes.
							var m = new CoverPageDesigner(null) { Owner = parentWindow };
							m.ShowDialog();
							if (FSExtensions.FileExists(m.Filepath) && RichMsgBox.Result.Yes == RichMsgBox.Show(string.Format(T._("Do you want to set \"{0}\" as cover page template?"), m.Filepath), T._("Confirm"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Question))
							{
								_onListSelectionChanged(m.Filepath, smlb);
								return true;
							}
							else return false;
						}
					}
					// Every other tag, such as "*" file items, returns true with no further
					// action.
					return true;
				},
				(ini, smlb) => // saveFunc
				{
					// Untagged items are stored as their text, and tagged ones with a "*" prefix,
					// matching the check when the list is built. For example, a file item
					// "cover.pdf" is saved as "*cover.pdf".
					if (smlb.SelectedValue is ComboBoxItem cbi)
						ini.SetString(smlb.Section, smlb.Name, cbi.Tag == null ? cbi.Content as string : "*" + (cbi.Content as string));
				},
				si => // onItemToString
				{
					// Items without string content, such as separators, map to an empty string.
					if (si is ComboBoxItem cbi) return cbi.Content as string ?? "";
					return "";
				});
		}

		/// <summary>
		/// Adds itemName as the newest "*" file item and selects it. It keeps the layout that
		/// AddCoverPageTemplate builds.
		/// </summary>
		static void _onListSelectionChanged(string itemName, SelfModifyingListTextItem smlb)
		{
			var l = new List<object>();
			foreach (var i in smlb.ListNames)
			{
				if (i is Separator s) // make hidden separator visible
				{
					// Among the separators built above, only the Tag "1" one carries a Tag, so
					// only it is made visible.
					if (s.Tag != null) s.Visibility = Visibility.Visible;
				}
				else if (i is ComboBoxItem cbi)
				{
					if (cbi.Tag is string t && t == "*") l.Add(i); // get file items
				}
			}
			// keep at most 4 file items
			if (l.Count >= 4) smlb.ListNames.Remove(l[0]);
			var cnbi = new ComboBoxItem { Content = itemName, Tag = "*" };
			// Count − 5 points just before the five-item tail, after the remaining file items. It
			// is computed after any removal, so the index stays correct. A path already in the
			// list is added again as a separate item.
			smlb.ListNames.Insert(smlb.ListNames.Count - 5, cnbi);
			smlb.SelectedValue = cnbi;
		}
		#endregion Cover page
	}
}
