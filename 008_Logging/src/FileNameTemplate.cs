/*
 * Turns file-name templates into concrete names by resolving named macros against per-file state
 * held on a FileNameTemplate instance. It also parses a simple XML byte stream tag by tag through
 * callbacks, and escapes or unescapes XML text. A FileNameTemplate is filled from settings
 * (LoadSettings, ReadCustomTexts); then ExpandForFile updates the container prefix and current
 * file path before expanding Template. That expansion goes through a TemplateExpander whose
 * resolver maps each macro key to a value. XmlStreamParser reads bytes through its own buffer,
 * expects a declaration and a root tag, then fills TagName, attributes and Text for each element
 * and invokes OnElement.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Logging
{
	/// <summary>
	/// Holds the state the macros read. ExpandForFile changes CurrentFilePath, FilePrefix and
	/// DestFileExtension on each call, so one instance carries state from file to file.
	/// </summary>
	public class FileNameTemplate
	{
		/// <summary>
		/// Zero is read as page 1 by srcfilepageno, but srcfilempageno formats the raw value.
		/// </summary>
		public int PageNumber;
		public string Template, CurrentFilePath, DestFileName, DestFileExtension, Worksheet, AuthorName, CreatorName, CustomTextValue, FilePrefix;
		/// <summary>
		/// Sets the zero-padding width through DigitFormat, and decides whether srcfilempageno
		/// yields anything (only above 1).
		/// </summary>
		public int PageCount = 1;
		/// <summary>
		/// Macro keys are compared after leading '*' characters are stripped and the name is
		/// lowercased. LoadSettings compares setting keys against the same constants exactly, with
		/// case.
		/// </summary>
		public const string SourceFilePath = "srcfilefullpath", SourceFolder = "srcfilefolder", SourceFolderName = "srcfilefoldername", SourceFileName = "srcfilename",
			SourceFileExtension = "srcfileext", SourceFileType = "srcfiletype", SourceFileDate = "srcfiledate", SourceFileTime = "srcfiletime", SourceFilePages = "srcfilepages",
			SourceFilePageNumber = "srcfilepageno", SourceFileMultiPageNumber = "srcfilempageno",
			DestinationFileName = "dstfilename", DestinationFileExtension = "dstfileext", WorksheetNameKey = "worksheetname", ContainerName = "containername",
			Time = "time", Date = "date", Author = "author", Creator = "creator", CustomText = "customtext",
			Copies = "copies", CopyMacro = "copy",
			ListItemNumber = "listitemno", SetNumber = "setno",
			PublicDocuments = "pubdocs", MyDocuments = "mydocs",
			MessageDeliveryTime = "msgdeliverytime", MessageFromAddress = "msgfromaddress", MessageFromName = "msgfromname", MessageToAddress = "msgtoaddress",
				MessageToName = "msgtoname", MessageSubject = "msgsubject",
			UserName = "user", ComputerName = "computer";
		/// <summary>
		/// -1 means unset. The copy, list and set macros return null while their controlling value
		/// is not positive or is negative, as each case checks.
		/// </summary>
		public int CopyCount = -1, CopyNumber = -1, ListItem = -1, SetIndex = -1;
		/// <summary>
		/// Maps the numeric argument of customtext(n) to its text, for example customtext(3) reads
		/// key 3.
		/// </summary>
		public Dictionary<int, string> CustomTexts;
		/// <summary>
		/// The full container path last seen by ExpandForFile, used to notice a change of
		/// container.
		/// </summary>
		private string lastContainer;
		/// <summary>
		/// Called for keys no case matches, with the name as written (leading '*' and original case
		/// kept) and the raw argument.
		/// </summary>
		public Func<String, String, String> CustomMacroResolver;

		/// <summary>
		/// Copies every data field, and gives CustomTexts a new dictionary (an empty one becomes
		/// null). CustomMacroResolver is not copied, so unknown macros on the clone resolve to null
		/// until a resolver is set.
		/// </summary>
		public FileNameTemplate Clone() =>
			new FileNameTemplate
			{
				Template = Template, CurrentFilePath = CurrentFilePath, DestFileName = DestFileName, DestFileExtension = DestFileExtension,
				Worksheet = Worksheet, PageCount = PageCount, PageNumber = PageNumber, FilePrefix = FilePrefix, lastContainer = lastContainer,
				AuthorName = AuthorName, CreatorName = CreatorName, CustomTextValue = CustomTextValue,
				CustomTexts = CollectionExtensions.IsNullOrEmpty(CustomTexts) ? null : new Dictionary<int, string>(CustomTexts),
				CopyCount = CopyCount, CopyNumber = CopyNumber, ListItem = ListItem, SetIndex = SetIndex, DeliveryTimeBinary = DeliveryTimeBinary,
				SenderAddress = SenderAddress, SenderName = SenderName, RecipientAddress = RecipientAddress, RecipientName = RecipientName,
				Subject = Subject
			};

		/// <summary>
		/// Each macro goes to the resolver lambda, which returns null for unknown keys or when any
		/// exception is thrown inside it. fileSafe starts as false unless passed in, and is used by
		/// the date, time and message cases to avoid characters that cannot appear in file names.
		/// </summary>
		public string Expand(string template, string defaultValue = null, bool? fileSafe = null)
		{
			FileNameTemplate context = this;
			fileSafe = fileSafe ?? false;
			return new TemplateExpander
			{
				Resolver = (name, argument) =>
				{
					try
					{
						// Once any macro name starts with '*', fileSafe stays true for every later
						// macro in this same Expand call, because the captured variable is
						// overwritten and never reset.
						fileSafe = fileSafe == true || name.StartsWith("*");
						// Every leading '*' is removed before matching, so "*SrcFileName" and
						// "srcfilename" select the same case.
						string key = name.TrimStart('*').ToLowerInvariant();
						switch (key)
						{
							case SourceFilePath:
							{
								if (StringExtensions.IsNullOrEmpty(context.CurrentFilePath)) return null;
								// A numeric argument selects a 1-based element of
								// PathHelper.SplitPathParts, for example "2" decrements to index
								// 1. A non-numeric or out-of-range argument gives an empty string,
								// not the full path.
								if (!StringExtensions.IsNullOrEmpty(argument))
								{
									if (int.TryParse(argument, out int partIndex))
									{
										string[] parts = PathHelper.SplitPathParts(context.CurrentFilePath);
										if (--partIndex >= 0 && partIndex < parts.Length)
											return parts[partIndex];
									}

									return "";
								}

								return context.CurrentFilePath;
							}
							case SourceFolder:
								return StringExtensions.IsNullOrEmpty(context.CurrentFilePath) ? null : PathHelper.GetParentDirectory(context.CurrentFilePath);
							case SourceFolderName:
								return StringExtensions.IsNullOrEmpty(context.CurrentFilePath) ? null : PathHelper.GetFileNameOnly(PathHelper.GetParentDirectory(context.CurrentFilePath));
							case SourceFileName:
							{
								if (StringExtensions.IsNullOrEmpty(context.CurrentFilePath)) return null;
								string fileStem = PathHelper.GetFileStem(context.CurrentFilePath);
								if (!StringExtensions.IsNullOrEmpty(argument))
								{
									// The argument is a case-insensitive regular expression on the
									// stem. If it does not match, the stem is returned unchanged.
									// If it matches, only the capture groups are kept: stem
									// "invoice-42" with "(.*)-(\d+)" gives "invoice42". A pattern
									// with no groups yields an empty string.
									var match = System.Text.RegularExpressions.Regex.Match(fileStem, argument,
										System.Text.RegularExpressions.RegexOptions.IgnoreCase);
									if (!match.Success) return fileStem;
									fileStem = "";
									// Group 0 (the whole match) is skipped and the upper bound of
									// 5 stops after group 4, so at most four groups are joined.
									for (Int32 group = 1; group < System.Math.Min(match.Groups.Count, 5); ++group)
										fileStem += match.Groups[group].Value;
								}

								return fileStem;
							}
							case SourceFileExtension:
								// The extension is returned without its leading dot.
								return StringExtensions.IsNullOrEmpty(context.CurrentFilePath) ? null : PathHelper.GetFileExtension(context.CurrentFilePath).TrimStart('.');
							case SourceFileType:
							{
								if (StringExtensions.IsNullOrEmpty(context.CurrentFilePath)) return null;
								var detector = new FileTypeDetector();
								// A description is returned only when detection returns 0 and an
								// entry exists for the detected format; otherwise the result is
								// null.
								return detector.DetectPath(context.CurrentFilePath, out CommandId format, false) == 0
									? detector.FindEntry(format) is var entry && entry != null ? entry.Description : null
									: null;
							}
							case SourceFileDate:
							{
								if (StringExtensions.IsNullOrEmpty(context.CurrentFilePath)) return null;
								// File-safe mode uses dashes instead of slashes in the default
								// date format.
								if (StringExtensions.IsNullOrEmpty(argument)) argument = fileSafe == true ? "MM-dd-yyyy" : "MM/dd/yyyy";
								FileHelper.TryGetLastWriteTime(context.CurrentFilePath, out DateTime fileDate);
								return fileDate.ToString(argument);
							}
							case SourceFileTime:
							{
								if (StringExtensions.IsNullOrEmpty(context.CurrentFilePath)) return null;
								// The backslashes make the colons literal rather than the
								// culture's time separator. File-safe mode uses dots instead.
								if (StringExtensions.IsNullOrEmpty(argument)) argument = fileSafe == true ? "HH.mm.ss" : "HH\\:mm\\:ss";
								FileHelper.TryGetLastWriteTime(context.CurrentFilePath, out DateTime fileTime);
								return fileTime.ToString(argument);
							}
							case SourceFilePages:
								return context.PageCount.ToString();
							case SourceFilePageNumber:
							{
								// A PageNumber of 0 is shown as page 1.
								Int32 pageNumber = (context.PageNumber == 0 ? 1 : context.PageNumber);
								if (StringExtensions.IsNullOrEmpty(argument))
									return pageNumber.ToString(context.DigitFormat());
								// "D*" in the argument becomes the computed width, so "{0:D*}"
								// with 12 pages becomes "{0:D2}".
								if (argument.Contains("D*"))
									argument = argument.Replace("D*", context.DigitFormat());
								// An argument containing "{0" is used as a composite format, for
								// example "_{0:D3}" gives "_003". Any other argument is a numeric
								// format string.
								return argument.Contains("{0") ? string.Format(argument, pageNumber) : pageNumber.ToString(argument);
							}
							case SourceFileMultiPageNumber:
							{
								// Single-page files get no page suffix at all.
								if (context.PageCount <= 1) return "";
								if (StringExtensions.IsNullOrEmpty(argument))
									return string.Format("-{0:" + context.DigitFormat() + "}", context.PageNumber);
								if (argument.Contains("D*"))
									argument = argument.Replace("D*", context.DigitFormat());
								return argument.Contains("{0") ? string.Format(argument, context.PageNumber) : context.PageNumber.ToString(argument);
							}
							case DestinationFileName:
								return context.DestFileName;
							case DestinationFileExtension:
								return context.DestFileExtension;
							case WorksheetNameKey:
								// The worksheet name comes with a leading dash so it can be
								// appended directly; without a worksheet the result is empty.
								return StringExtensions.IsNullOrEmpty(context.Worksheet) ? "" : "-" + context.Worksheet;
							case ContainerName:
								return StringExtensions.IsNullOrEmpty(context.FilePrefix) ? "" : context.FilePrefix;
							case Time:
							{
								if (StringExtensions.IsNullOrEmpty(argument)) argument = fileSafe == true ? "HH.mm.ss" : "HH\\:mm\\:ss";
								var now = DateTime.Now;
								return now.ToString(argument);
							}
							case Date:
							{
								// Unlike time, the default date format does not depend on
								// fileSafe.
								if (StringExtensions.IsNullOrEmpty(argument)) argument = "dd.MM.yyyy";
								var now = DateTime.Now;
								return now.ToString(argument);
							}
							case Author:
								return context.AuthorName;
							case Creator:
								return context.CreatorName;
							case CustomText:
							{
								// customtext(n) uses the indexed text when n parses and exists in
								// CustomTexts. Otherwise it falls back to CustomTextValue.
								if (!StringExtensions.IsNullOrEmpty(argument) && int.TryParse(argument, out Int32 textIndex) &&
								    !CollectionExtensions.IsNullOrEmpty(context.CustomTexts) && context.CustomTexts.TryGetValue(textIndex, out String text))
									return text;
								return context.CustomTextValue;
							}
							case Copies:
								return context.CopyCount > 0 ? context.CopyCount.ToString() : null;
							case CopyMacro:
								// While CopyCount is positive but CopyNumber is still -1, the
								// result is "?".
								return context.CopyCount > 0 ? context.CopyNumber == -1 ? "?" : context.CopyNumber.ToString() : null;
							case ListItemNumber:
							{
								// An optional argument is a numeric format, for example "D3" turns
								// item 7 into "007".
								if (context.ListItem < 0) return null;
								if (!StringExtensions.IsNullOrEmpty(argument))
									return context.ListItem.ToString(argument);
								return context.ListItem.ToString();
							}
							case SetNumber:
							{
								if (context.SetIndex < 0) return null;
								if (!StringExtensions.IsNullOrEmpty(argument))
									return context.SetIndex.ToString(argument);
								return context.SetIndex.ToString();
							}
							case PublicDocuments:
								return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
							case MyDocuments:
								// Environment.SpecialFolder.Personal is the user's documents
								// folder.
								return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
							case MessageDeliveryTime:
							{
								// DeliveryTimeBinary holds a long in text form, as produced by
								// DateTime.ToBinary. A missing or unparsable value yields an empty
								// string through the catch.
								if (StringExtensions.IsNullOrEmpty(argument)) argument = fileSafe == true ? "dd.MM.yyyy HH.mm.ss" : "dd.MM.yyyy HH:mm:ss";
								string deliveryTime = context.DeliveryTimeBinary ?? "";
								try
								{
									deliveryTime = DateTime.FromBinary(long.Parse(deliveryTime)).ToString(argument);
								}
								catch
								{
									deliveryTime = "";
								}

								// In file-safe mode, characters invalid in file names are replaced
								// with '_'.
								return fileSafe == true ? FileHelpers.ReplaceInvalidFileNameChars(deliveryTime, '_') : deliveryTime;
							}
							// The non-short-circuit '&' still gives the intended choice:
							// replacement happens only when the value is non-null and fileSafe is
							// true. Otherwise the raw value is returned, or "" for null. The next
							// four cases follow the same pattern.
							case MessageFromAddress: return context.SenderAddress != null & fileSafe == true ? FileHelpers.ReplaceInvalidFileNameChars(context.SenderAddress, '_') : context.SenderAddress ?? "";
							case MessageFromName: return context.SenderName != null & fileSafe == true ? FileHelpers.ReplaceInvalidFileNameChars(context.SenderName, '_') : context.SenderName ?? "";
							case MessageToAddress: return context.RecipientAddress != null & fileSafe == true ? FileHelpers.ReplaceInvalidFileNameChars(context.RecipientAddress, '_') : context.RecipientAddress ?? "";
							case MessageToName: return context.RecipientName != null & fileSafe == true ? FileHelpers.ReplaceInvalidFileNameChars(context.RecipientName, '_') : context.RecipientName ?? "";
							case MessageSubject: return context.Subject != null & fileSafe == true ? FileHelpers.ReplaceInvalidFileNameChars(context.Subject, '_') : context.Subject ?? "";
							case UserName:
								return Environment.UserName;
							case ComputerName:
								return Environment.MachineName;
							default:
								// Unmatched keys go to the custom resolver. Without one, the break
								// leads to the null return below.
								if (context.CustomMacroResolver != null)
									return context.CustomMacroResolver(name, argument);
								break;
						}
					}
					catch
					{
					}

					// Reached for unknown macros without a resolver and for any exception
					// swallowed above.
					return null;
				}
			}.Expand(template, defaultValue);
		}

		/// <summary>
		/// Counts the decimal digits of PageCount to build a padding format: 250 pages give "D3". A
		/// PageCount of 0 or less gives plain "D".
		/// </summary>
		private string DigitFormat()
		{
			int digits = 0;
			for (int rest = PageCount; rest > 0; rest /= 10)
				digits++;
			return digits != 0 ? "D" + digits.ToString() : "D";
		}

		/// <summary>
		/// Expands Template for one file inside a container. When the container path differs from
		/// the previous call, the container's name without extension plus "." is appended to
		/// FilePrefix. Nested calls therefore build "outer.inner.", while repeated calls with the
		/// same container leave it alone.
		/// </summary>
		public string ExpandForFile(string containerPath, string fileName)
		{
			if (lastContainer != containerPath)
			{
				lastContainer = containerPath;
				// The full path is kept in lastContainer first; the parameter is then reused to
				// hold only the name stem.
				containerPath = Path.GetFileNameWithoutExtension(containerPath);
				if (FilePrefix == null)
					FilePrefix = containerPath + ".";
				else
					FilePrefix = FilePrefix + containerPath + ".";
			}

			// This combines the file name onto the container path, replacing the previous file.
			CurrentFilePath = Path.Combine(lastContainer ?? "", fileName);
			// Overwrites any DestFileExtension loaded from settings with the current file's
			// extension, without its dot.
			DestFileExtension = Path.GetExtension(fileName).TrimStart('.');
			return Expand(Template);
		}

		/// <summary>
		/// Applies known setting keys, matched exactly and with case; other keys are ignored. A
		/// null or empty dictionary changes nothing.
		/// </summary>
		public void LoadSettings(Dictionary<String, String> settings)
		{
			if (CollectionExtensions.IsNullOrEmpty(settings)) return;
			foreach (var entry in settings)
			{
				switch (entry.Key)
				{
					case DestinationFileName: DestFileName = settings[entry.Key]; break;
					case DestinationFileExtension: DestFileExtension = settings[entry.Key]; break;
					case WorksheetNameKey: Worksheet = settings[entry.Key]; break;
					case ContainerName: FilePrefix = settings[entry.Key]; break;
					case Author: AuthorName = settings[entry.Key]; break;
					case Creator: CreatorName = settings[entry.Key]; break;
					case CustomText: CustomTextValue = settings[entry.Key]; break;
					// int.TryParse writes 0 on failure, so a non-numeric "copies" value sets
					// CopyCount to 0 and the copy macros then return null.
					case Copies: int.TryParse(settings[entry.Key], out CopyCount); break;
					case CopyMacro: int.TryParse(settings[entry.Key], out CopyNumber); break;
					case ListItemNumber: int.TryParse(settings[entry.Key], out ListItem); break;
					case SetNumber: int.TryParse(settings[entry.Key], out SetIndex); break;
				}
			}
		}

		/// <summary>
		/// Builds translated group titles, each with sample macro strings and translated
		/// descriptions. Some arrays contain null entries between items, which consumers have to
		/// allow for.
		/// </summary>
		public static List<Tuple<String, Tuple<String, String>[]>> GetMacroGroups() =>
			new List<Tuple<String, Tuple<String, String>[]>>
			{
				new Tuple<String, Tuple<String, String>[]>(LocaleManager.Translate("Filename", ""), new[]
				{
					new Tuple<String, String>("*srcfilename", LocaleManager.Translate("Source file name", "")),
					new Tuple<String, String>("*srcfileext", LocaleManager.Translate("Source file extension", "")),
					new Tuple<String, String>("*srcfilefullpath(1)", LocaleManager.Translate("Source file path 1-st part", "")),
					new Tuple<String, String>("*srcfilefullpath(2)", LocaleManager.Translate("Source file path 2-nd part", "")),
					new Tuple<String, String>("*srcfilefullpath(3)", LocaleManager.Translate("Source file path 3-rd part", "")),
					new Tuple<String, String>("*srcfiletype", LocaleManager.Translate("Source file type", "")),
					null,
					new Tuple<string, string>("*containername", LocaleManager.Translate("Container name", ""))
				}),
				new Tuple<String, Tuple<String, String>[]>(LocaleManager.Translate("Regular expression of source file name", ""), new[]
				{
					new Tuple<String, String>("*srcfilename(\"^(\\d+)\")", LocaleManager.Translate("Take digits from the beginning", "")),
					new Tuple<String, String>("*srcfilename(\"(\\d+)$\")", LocaleManager.Translate("Take digits from the end", "")),
					new Tuple<String, String>("*srcfilename(\"^(.{1,10})\")",
						LocaleManager.Translate("Take any first 10 symbols", "Context: Any first 10 symbols")),
					new Tuple<String, String>("*srcfilename" +
					                          "(\"-(.*)\")",
						LocaleManager.Translate("Take any symbols after dash", "Context: Any symbols after dash")),
					new Tuple<String, String>("*srcfilename(\"(.*)quick brown fox(.*)\")",
						LocaleManager.Translate("Cut \"quick brown fox\" from filename",
							"Context: Cut substring \"[custom text]\" https://en.wikipedia.org/wiki/The_quick_brown_fox_jumps_over_the_lazy_dog")),
					new Tuple<String, String>("*srcfilename(\"^.{1}(.*?)$\")", LocaleManager.Translate("Cut one character", "")),
				}),
				new Tuple<String, Tuple<String, String>[]>(LocaleManager.Translate("Date/Time", ""), new[]
				{
					new Tuple<String, String>("*date(dd.MM.yyyy)", LocaleManager.Translate("Date (DD.MM.YYYY)", "")),
					new Tuple<String, String>("*date(yyyy)", LocaleManager.Translate("Year", "")),
					new Tuple<String, String>("*date(MM)", LocaleManager.Translate("Month", "")),
					new Tuple<String, String>("*date(dd)", LocaleManager.Translate("Day", "")),
					null,
					new Tuple<String, String>("*time(HH-mm-ss)", LocaleManager.Translate("Time (HH-MM-SS)", "")),
					new Tuple<String, String>("*time(HH)", LocaleManager.Translate("Hour", "")),
					new Tuple<String, String>("*time(mm)", LocaleManager.Translate("Minute", "")),
					new Tuple<String, String>("*time(ss)", LocaleManager.Translate("Second", "")),
					new Tuple<String, String>("*time(ms)", LocaleManager.Translate("Millisecond", "")),
				}),
				new Tuple<String, Tuple<String, String>[]>(LocaleManager.Translate("Miscellaneous", ""), new[]
				{
					new Tuple<string, string>("*srcfilepages", LocaleManager.Translate("Source file pages", "")),
					new Tuple<string, string>("*srcfilempageno", LocaleManager.Translate("Source file page number", "")),
					new Tuple<string, string>("*srcfilempageno(_{0:D2})",
						LocaleManager.Translate("Source file page number, 2 digit number / 01", "")),
					new Tuple<string, string>("*srcfilempageno(_{0:D3})",
						LocaleManager.Translate("Source file page number, 3 digit number / 001", "")),
					new Tuple<string, string>("*srcfilempageno(_{0:D4})",
						LocaleManager.Translate("Source file page number, 4 digit number / 0001", "")),
					new Tuple<string, string>("*srcfilempageno(_{0:D5})",
						LocaleManager.Translate("Source file page number, 5 digit number / 00001", "")),
					new Tuple<string, string>("*srcfilempageno(_{0:D6})",
						LocaleManager.Translate("Source file page number, 6 digit number / 000001", "")),
					null,
					new Tuple<String, String>("*user", LocaleManager.Translate("User name", "")),
					new Tuple<String, String>("*computer", LocaleManager.Translate("Computer name", "")),
				}),
			};

		/// <summary>
		/// Collects numbered custom texts from an ini section. Each key returned for the
		/// "CustomText_" prefix has the prefix removed, ignoring case, and the remainder is parsed
		/// as the index, so "CustomText_3" fills index 3. Keys with a non-numeric remainder are
		/// skipped. If two keys parse to the same index, the later one wins. The result is null
		/// when nothing qualifies.
		/// </summary>
		public static Dictionary<Int32, String> ReadCustomTexts(IniFile ini, String section)
		{
			Dictionary<Int32, String> texts = null;
			var keys = ini.GetKeyNames(section, "CustomText_");
			if (!CollectionExtensions.IsNullOrEmpty(keys))
			{
				// The bare "CustomText" key is removed so only numbered keys are considered.
				keys.Remove("CustomText");
				foreach (var key in keys)
					if (int.TryParse(StringExtensions.TrimPrefix(key, "CustomText_", true, StringComparison.OrdinalIgnoreCase),
						out Int32 index))
					{
						if (texts == null) texts = new Dictionary<Int32, String>();
						texts[index] = ini.GetString(section, key, "", 0);
					}
			}

			return texts;
		}

		/// <summary>
		/// Message metadata read by the msg* macros. DeliveryTimeBinary is the text form of a
		/// binary DateTime value.
		/// </summary>
		public string DeliveryTimeBinary, SenderAddress, SenderName, RecipientAddress, RecipientName, Subject;
	}

	/// <summary>
	/// Parses a document one element at a time below the root. Each element's name, attributes and
	/// text fill this parser's state, then OnElement runs. The state is reset for the next tag, so
	/// callbacks must copy what they need.
	/// </summary>
	public class XmlStreamParser
	{
		private string tagName, text;
		private bool hasChildren, atEnd;
		private Func<XmlStreamParser, bool> rootValidator;
		private Action<XmlStreamParser> onElement;
		private Func<String, bool> tagNameValidator;

		public string TagName
		{
			get => tagName;
			set => tagName = value;
		}

		public string Text
		{
			get => text;
			set => text = value;
		}

		public bool HasChildren
		{
			get => hasChildren;
			set => hasChildren = value;
		}

		public bool AtEnd
		{
			get => atEnd;
			set => atEnd = value;
		}

		/// <summary>
		/// Called once the root tag has been parsed; returning false makes ReadRoot throw.
		/// </summary>
		public Func<XmlStreamParser, Boolean> RootValidator
		{
			get => rootValidator;
			set => rootValidator = value;
		}

		public Action<XmlStreamParser> OnElement
		{
			get => onElement;
			set => onElement = value;
		}

		/// <summary>
		/// Called with each tag's first token; returning false throws before the name is stored.
		/// </summary>
		public Func<String, Boolean> ValidateTagName
		{
			get => tagNameValidator;
			set => tagNameValidator = value;
		}

		/// <summary>
		/// Attributes of the current tag only. A repeated attribute name keeps its last value.
		/// </summary>
		private Dictionary<String, String> attributes = new Dictionary<String, String>();

		public String GetAttribute(String name) => attributes.ContainsKey(name) ? attributes[name] : null;

		/// <summary>
		/// Reads the "T" attribute, decodes it with BinaryTimeEncoder.DecodeLong and passes the
		/// result to DateTime.FromBinary. A missing attribute or any failure gives
		/// DateTime.MinValue.
		/// </summary>
		public DateTime GetTimestamp()
		{
			try
			{
				var value = GetAttribute("T");
				if (!StringExtensions.IsNullOrEmpty(value))
					return DateTime.FromBinary(BinaryTimeEncoder.DecodeLong(value));
			}
			catch
			{
			}

			return DateTime.MinValue;
		}

		/// <summary>
		/// The order is fixed: declaration, then root, then child elements. A self-closing root
		/// ends parsing without reading elements.
		/// </summary>
		public void ReadDocument()
		{
			Reset();
			AtEnd = false;
			String declaration = ReadTag();
			if (declaration == null) throw CreateError("Bad Xml");

			// The declaration must begin with "?xml " including the space.
			if (!declaration.StartsWith("?xml ")) throw CreateError("Xml dcl missing");
			ReadRoot(out Boolean selfClosing);
			if (selfClosing) return;
			ReadElements();
		}

		/// <summary>
		/// Splits the root tag on spaces while keeping spaces inside quoted values. A space ends a
		/// token only when the token already ends in a quote or has no `="` yet. For example, `root
		/// a="x y" b="z"` gives "root", `a="x y"` and `b="z"`.
		/// </summary>
		private void ReadRoot(out Boolean selfClosing)
		{
			selfClosing = false;
			String tag = ReadTag();
			if (tag == null) throw CreateError("Bad Xml: root tag not found");

			if (tag.EndsWith("/"))
			{
				selfClosing = true;
				tag = StringExtensions.RemoveLastChar(tag);
			}

			// Clearing TagName here makes AddToken treat the first token as the name.
			Reset();
			String token = "";
			foreach (var ch in tag)
				if (ch == ' ')
				{
					if (token.EndsWith("\"") || !token.Contains("=\""))
					{
						AddToken(ref token);
						continue;
					}

					token += ch;
				}
				else
					token += ch;

			if (token != "") AddToken(ref token);
			if (RootValidator?.Invoke(this) == false) throw CreateError("Invalid root tag \"" + TagName + "\"");
			// Stored so ReadElements can skip the root's end tag.
			closingRootTag = "/" + TagName;
		}

		/// <summary>
		/// Reads each tag at this level. Tags equal to the stored closing root tag are skipped;
		/// that value is null in a replay parser. A non-self-closing element is consumed up to its
		/// matching end tag, and nested tags are tracked by depth instead of being reported.
		/// </summary>
		private void ReadElements()
		{
			while (!AtEnd)
			{
				String tag = ReadTag();
				if (tag == null) break;

				if (tag == closingRootTag) continue;
				Reset();
				Boolean selfClosing = false;
				if (tag.EndsWith("/"))
				{
					selfClosing = true;
					tag = StringExtensions.RemoveLastChar(tag);
				}

				String token = "";
				foreach (var ch in tag)
					if (ch == ' ')
					{
						if (token.EndsWith("\"") || !token.Contains("=\""))
						{
							AddToken(ref token);
							continue;
						}

						token += ch;
					}
					else
						token += ch;

				if (token != "") AddToken(ref token);
				if (selfClosing) OnElement?.Invoke(this);
				else
				{
					Int32 depth = 0;
					Boolean textTaken = false;
					var textBytes = new List<Byte>();
					Byte current = 0;
					while (!AtEnd)
					{
						current = ReadByte();
						// Text counts only up to the first '<'. The byte is pushed back so ReadTag
						// can find it again.
						if (current == '<')
						{
							if (!CollectionExtensions.IsEmpty(textBytes))
							{
								Text = StringExtensions.FromUtf8Bytes(textBytes.ToArray(), "").Trim();
								textTaken = true;
							}

							UnreadByte();
							// Absolute stream offset of the '<': the buffer holds the bytes that
							// end at stream.Position. contentStart is set only at the first child,
							// and contentEnd moves on each '<'. Together they end up spanning from
							// the first child to the start of the element's end tag.
							if (contentStart == 0)
								contentStart = stream.Position - bufferLength + bufferPos;
							contentEnd = stream.Position - bufferLength + bufferPos;
							{
								String inner = ReadTag();
								if (inner == null) throw CreateError("Bad Xml: unclosed parenthesis & EOF reached");
								if (inner.StartsWith("/"))
								{
									// Only the end tag with this element's name at depth 0
									// finishes the element. Nested self-closing tags leave depth
									// unchanged.
									if (depth == 0 && inner == "/" + TagName) break;
									--depth;
								}
								else if (!inner.EndsWith("/")) ++depth;
							}
							// Set only for tags that did not end the element, so a text-only
							// element keeps HasChildren false.
							HasChildren = true;
						}
						else if (!textTaken) textBytes.Add(current);
					}

					// Covers elements whose text runs up to the end tag with no child tag in
					// between.
					if (!textTaken && !CollectionExtensions.IsEmpty(textBytes))
						Text = StringExtensions.FromUtf8Bytes(textBytes.ToArray(), "").Trim();
					OnElement?.Invoke(this);
				}
			}
		}

		/// <summary>
		/// The first token becomes the validated tag name; its echo in the error is cut to 12
		/// characters. Later tokens must split on '=' into exactly two parts, so a value containing
		/// '=' throws. Surrounding quotes are trimmed from the value.
		/// </summary>
		private void AddToken(ref String token)
		{
			if (TagName == "")
			{
				if (ValidateTagName?.Invoke(token) == false) throw CreateError("Invalid tag name: \"" + (token.Length > 12 ? token.Substring(0, 12) : token) + "\"");

				TagName = token;
			}
			else
			{
				String[] parts = token.Split('=');
				if (parts.Length != 2) throw CreateError("Bad attribute");

				attributes[parts[0]] = parts[1].Trim('"');
			}

			token = "";
		}

		/// <summary>
		/// contentStart is zeroed so ReadElements can detect the first child. contentEnd is left as
		/// it was.
		/// </summary>
		private void Reset()
		{
			attributes.Clear();
			TagName = "";
			Text = "";
			HasChildren = false;
			contentStart = 0;
		}

		/// <summary>
		/// Re-parses the current element's child bytes with a new parser that shares only
		/// OnElement. It reads directly from the underlying stream and afterwards restores the
		/// stream position, so buffered reading continues where it was. It does nothing when the
		/// element has no children.
		/// </summary>
		public void ReplayContent()
		{
			if (HasChildren != true) return;
			var savedPosition = stream.Position;
			try
			{
				var length = contentEnd - contentStart;
				// A non-positive span throws "Internal error" instead of parsing nothing.
				if (length <= 0) throw CreateError("Internal error");

				stream.Position = contentStart;
				var content = new Byte[length];
				var read = stream.Read(content, 0, content.Length);
				// Uses only the bytes actually read, which may be fewer than requested.
				using (var contentStream = new MemoryStream(content, 0, read))
				{
					new XmlStreamParser(contentStream) { OnElement = OnElement }.ReadElements();
					return;
				}
			}
			finally
			{
				stream.Position = savedPosition;
			}
		}

		/// <summary>
		/// Absolute stream offsets of the current element's child content, used by ReplayContent.
		/// </summary>
		internal long contentStart, contentEnd;
		private Stream stream;
		private byte[] buffer;
		private int bufferPos, bufferLength;
		private String closingRootTag;
		private int line, column;

		public XmlStreamParser(Stream source)
		{
			stream = source;
			// The buffer holds at most 4096 bytes, or the whole stream if shorter.
			buffer = new Byte[Math.Min(source.Length, 4096)];
			bufferPos = bufferLength = 0;
		}

		/// <summary>
		/// Refills the buffer when exhausted. At end of stream it sets AtEnd and returns a fixed
		/// byte, so callers must check AtEnd. A line-feed byte increments line and resets column;
		/// every other byte advances column.
		/// </summary>
		private byte ReadByte()
		{
			if (bufferPos >= bufferLength)
			{
				bufferLength = stream?.Read(buffer, 0, buffer.Length) ?? 0;
				if (bufferLength == 0)
				{
					AtEnd = true;
					return 63;
				}
				bufferPos = 0;
			}

			Byte value = buffer[bufferPos++];
			if (value == 10) return (++line, column = 0, value).Item3;
			return (++column, value).Item2;
		}

		/// <summary>
		/// Steps back one byte in the current buffer; line is not adjusted.
		/// </summary>
		private void UnreadByte()
		{
			bufferPos--;
			column--;
		}

		/// <summary>
		/// Discards bytes until the target is consumed; returns false if the stream ends first.
		/// </summary>
		private bool SkipTo(byte target)
		{
			while (!AtEnd)
				if (ReadByte() == target)
					return true;

			return false;
		}

		/// <summary>
		/// Returns the text between '&lt;' and '&gt;' without the brackets, with trailing
		/// whitespace trimmed: "&lt;item a=\"1\"/&gt;" gives `item a="1"/`. Returns null when no
		/// '&lt;' remains, and throws when '&gt;' is missing.
		/// </summary>
		private String ReadTag()
		{
			if (!SkipTo((Byte)'<')) return null;
			var tagBytes = new List<Byte>();
			Byte value = 0;
			while (!AtEnd)
			{
				value = ReadByte();
				if (value == '>') break;
				tagBytes.Add(value);
			}

			if (value != '>') throw CreateError("'>' not found");
			return StringExtensions.FromUtf8Bytes(tagBytes.ToArray(), "").TrimEnd();
		}

		/// <summary>
		/// Adds the tracked line and column to the message, plus an offset computed as stream
		/// position plus buffer index.
		/// </summary>
		private AppException CreateError(String message)
		{
			message += String.Format("\nLine: {0}, column: {1}\nOffset: {2}", line, column, stream.Position + bufferPos);
			return new AppException(message);
		}
	}

	public static class XmlEscaping
	{
		/// <summary>
		/// Escapes '&lt;', '&gt;' and '&amp;', and keeps newline, carriage return and tab. Other
		/// characters below code 32 become '_', and quotes are left as they are. Null or empty
		/// input is returned unchanged.
		/// </summary>
		public static String XmlEscape(this String value)
		{
			if (StringExtensions.IsNullOrEmpty(value)) return value;
			System.Text.StringBuilder result = new System.Text.StringBuilder(value.Length + 256);
			var source = value;
			foreach (var ch in source)
				switch (ch)
				{
					case '<': result.Append("&lt;"); break;
					case '>': result.Append("&gt;"); break;
					case '&': result.Append("&amp;"); break;
					case '\n':
					case '\r':
					case '\t': result.Append(ch); break;
					default: result.Append(ch < 32 ? '_' : ch); break;
				}

			return result.ToString();
		}

		/// <summary>
		/// "&amp;amp;" is replaced last, so "&amp;amp;lt;" becomes "&amp;lt;" and not "&lt;". A
		/// null value throws, since Replace is called on it.
		/// </summary>
		public static String XmlUnescape(this String value) =>
			value.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&");
	}
}
