/*
 * Holds one output format's save options and moves them between an INI job file and a settings
 * list. A subclass constructor sets the options its format does not use to null. FromIni then
 * builds the object, so Get reads only the remaining entries, falls back to the constructor's
 * values, and runs Validate last. Set writes the same non-null options back, and Set_Format_PIL
 * builds editor rows from an INI file, using the current values as row defaults.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// The save options of one output format, kept in the job INI section "OutFormat_&lt;type&gt;"
	/// under the option names. An option set to null is not used by that format: it is neither
	/// written, read nor shown.
	/// </summary>
	public abstract class FormatSaveSettings
	{
		public abstract FileType FileType { get; protected set; }
		/// <summary>
		/// Name comes from the enum member, so FileType.Jpeg gives "Jpeg" and SectionName gives
		/// "OutFormat_Jpeg". Renaming a FileType member changes the section its saved options are
		/// read from.
		/// </summary>
		public string Name => FileType.ToString();
		public string SectionName => "OutFormat_" + Name;

		public PictureFormat PictureFormat { get; set; } = PictureFormat.Unknown;
		public PixelType PixelType { get; set; } = PixelType.RGB_24;
		/// <summary>
		/// DefPixelType is the fallback when the INI has no PixelType entry, and the default of the
		/// colour-depth row. Set never writes it.
		/// </summary>
		public PixelType DefPixelType { get; set; } = PixelType.RGB_24;
		/// <summary>The pixel types the settings list offers, as (name, value).</summary>
		protected List<Tuple<string, int>> availPixelTypes;

		/// <summary>
		/// It has no initializer, so it is null in this class and stays unused unless a subclass
		/// gives it a value.
		/// </summary>
		public int? FlateCompressionLevel { get; set; }
		public int? MinSize { get; set; } = 0;
		public bool? Ocr { get; set; } = false;
		public MultipageType? MultipageType { get; set; } = Utils.MultipageType.AsIs;
		public SplitMode? SplitMode { get; set; } = Utils.SplitMode.ByPages;
		public int? SplitStep { get; set; } = 1;
		public int? InsertTo { get; set; } = Utils.Const.InsertTo_End;
		public string CombineFile { get; set; }
		public string DefaultCombineFile { get; set; }
		/// <summary>
		/// The GIF and JPEG subclasses leave this at false, unlike the document formats, so they
		/// still read and write CreateThumbnail.
		/// </summary>
		public bool? CreateThumbnail { get; set; } = false;

		public static T FromIni<T>(IniFile ini) where T : FormatSaveSettings, new()
		{
			// new T() must run before Get, because the constructor nulls the unused options and
			// Get relies on that null test to skip them.
			var rv = new T();
			rv.Get(ini, rv.SectionName);
			return rv;
		}

		public virtual void Get(IniFile ini, string section)
		{
			// PixelType is read for every format, and it falls back to DefPixelType rather than to
			// the current PixelType.
			PixelType = (PixelType)ini.GetUInt(section, nameof(PixelType), (uint)DefPixelType);
			if (FlateCompressionLevel != null) FlateCompressionLevel = ini.GetInt(section, nameof(FlateCompressionLevel), FlateCompressionLevel.Value);
			if (MinSize != null) MinSize = ini.GetInt(section, nameof(MinSize), MinSize.Value);
			if (Ocr != null) Ocr = ini.GetBool(section, nameof(Ocr), Ocr.Value);
			if (MultipageType != null) MultipageType = (MultipageType)ini.GetInt(section, nameof(MultipageType), (int)MultipageType.Value);
			if (SplitMode != null) SplitMode = (SplitMode)ini.GetInt(section, nameof(SplitMode), (int)SplitMode.Value);
			if (SplitStep != null) SplitStep = ini.GetInt(section, nameof(SplitStep), SplitStep.Value);
			if (InsertTo != null) InsertTo = ini.GetInt(section, nameof(InsertTo), InsertTo.Value);
			// The fallback prefers DefaultCombineFile, and CombineFile is used only when no
			// default is set.
			if (CombineFile != null) CombineFile = ini.GetString(section, nameof(CombineFile), DefaultCombineFile ?? CombineFile);
			if (CreateThumbnail != null) CreateThumbnail = ini.GetBool(section, nameof(CreateThumbnail), CreateThumbnail.Value);
			// Validate runs after every entry is read, so an override sees the complete loaded
			// set.
			Validate();
		}

		public virtual void Set(IniFile ini, string section)
		{
			// Set writes only the non-null options, mirroring Get, so a round trip through Set and
			// Get keeps the same entries.
			ini.SetUInt(section, nameof(PixelType), (uint)PixelType);
			if (FlateCompressionLevel != null) ini.SetInt(section, nameof(FlateCompressionLevel), FlateCompressionLevel.Value);
			if (MinSize != null) ini.SetInt(section, nameof(MinSize), MinSize.Value);
			if (Ocr != null) ini.SetBool(section, nameof(Ocr), Ocr.Value);
			if (MultipageType != null) ini.SetInt(section, nameof(MultipageType), (int)MultipageType.Value);
			if (SplitMode != null) ini.SetInt(section, nameof(SplitMode), (int)SplitMode.Value);
			if (SplitStep != null) ini.SetInt(section, nameof(SplitStep), SplitStep.Value);
			if (InsertTo != null) ini.SetInt(section, nameof(InsertTo), InsertTo.Value);
			if (CombineFile != null) ini.SetString(section, nameof(CombineFile), CombineFile);
			if (CreateThumbnail != null) ini.SetBool(section, nameof(CreateThumbnail), CreateThumbnail.Value);
		}

		/// <summary>Brings options that do not fit each other into agreement after loading.</summary>
		protected virtual void Validate() { }

		/// <summary>Adds the format's options to a settings list, with the values of from.</summary>
		public virtual void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			// Each row takes its value from the from file, with the object's current value as its
			// default. A subclass that leaves availPixelTypes null gets no colour-depth row. Only
			// five options get rows here; MinSize, SplitMode, SplitStep, InsertTo and
			// CreateThumbnail do not.
			if (availPixelTypes != null)
				lst.AddListBox(null, section, nameof(PixelType), T._("Color depth"), (int)from.GetUInt(section, nameof(PixelType), (uint)DefPixelType), (int)DefPixelType, availPixelTypes);
			if (FlateCompressionLevel != null)
				lst.AddLongUpDown(null, section, nameof(FlateCompressionLevel), T._("Compression level"), from.GetInt(section, nameof(FlateCompressionLevel), FlateCompressionLevel.Value), FlateCompressionLevel.Value, 0, 100, 1, "{0}%");
			if (MultipageType != null)
				lst.AddListBox(null, section, nameof(MultipageType), T._("Multipage"), from.GetInt(section, nameof(MultipageType), (int)MultipageType.Value), (int)MultipageType.Value,
					new List<Tuple<string, int>> { new(T._("Split into single pages"), (int)Utils.MultipageType.Split), new(T._("Keep pages in one file"), (int)Utils.MultipageType.AsIs), new(T._("Append to an existing file"), (int)Utils.MultipageType.Append) });
			if (CombineFile != null)
				lst.AddString(null, section, nameof(CombineFile), T._("Combined file name"), from.GetString(section, nameof(CombineFile), DefaultCombineFile ?? CombineFile), DefaultCombineFile);
			if (Ocr != null)
				lst.AddBool(null, section, nameof(Ocr), T._("Recognize text (OCR)"), from.GetBool(section, nameof(Ocr), Ocr.Value), false);
		}
	}
}
