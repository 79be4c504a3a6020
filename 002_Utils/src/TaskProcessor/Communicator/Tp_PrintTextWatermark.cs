/*
 * Holds one text watermark setting and moves it to and from an IniFile section, with every key
 * built as the given prefix plus a fixed suffix such as "Enabled" or "HorPos". FromIni creates a
 * default instance and fills it through Get, and Set writes the same keys back, so a Get after a
 * Set on the same section and prefix restores the values. The font reads and writes through its
 * own Get and Set under that same section and prefix. Clone returns a new instance that takes its
 * font from font.Clone() instead of sharing the same reference.
 */
using System;
using Utils;

namespace TaskProcessor.Communicator {
	/// <summary> Defines the TaskProcessor print text watermark setting </summary>
	public class Tp_PrintTextWatermark {
		public bool enabled;
		public Tp_Font font = new Tp_Font();
		public UInt32 backgroundColor;
		public Int32 rotationAngle;
		public Utils.Position horPos = Position.super;
		public Utils.Position verPos = Position.super;
		public Int32 horOffset;
		public Int32 verOffset;
		public bool ignoreHardMarginsOnPage=false;
		public string template = "";

		public static Tp_PrintTextWatermark FromIni(IniFile ini, string section, string entryNamePrefix) {
			var tpw= new Tp_PrintTextWatermark();
			tpw.Get(ini, section, entryNamePrefix);
			return tpw;
		}
		public Tp_PrintTextWatermark Clone() {
			return new Tp_PrintTextWatermark() {
				enabled = enabled,
				font = font.Clone(),
				backgroundColor = backgroundColor,
				rotationAngle = rotationAngle,
				horPos = horPos,
				verPos = verPos,
				horOffset = horOffset,
				verOffset = verOffset,
				ignoreHardMarginsOnPage = ignoreHardMarginsOnPage,
				template = template
			};
		}
		public void Get(IniFile ini, string section, string entryNamePrefix) {
			enabled = ini.GetBool(section, entryNamePrefix+"Enabled", false);
			font.Get(ini, section, entryNamePrefix);
			backgroundColor = ini.GetUInt(section, entryNamePrefix+"BackgroundColor", 0);
			rotationAngle = ini.GetInt(section, entryNamePrefix+"RotationAngle", 0);
			// Stored integers are cast straight to Position with no range check, so any number in
			// the file becomes a Position value; a missing key falls back to Position.super.
			horPos = (Utils.Position)ini.GetInt(section, entryNamePrefix+"HorPos", (int)Utils.Position.super);
			verPos = (Utils.Position)ini.GetInt(section, entryNamePrefix+"VerPos", (int)Utils.Position.super);
			horOffset = ini.GetInt(section, entryNamePrefix+"HorOffset", 0);
			verOffset = ini.GetInt(section, entryNamePrefix+"VerOffset", 0);
			ignoreHardMarginsOnPage = ini.GetBool(section, entryNamePrefix + "IgnoreHardMarginsOnPage", false);
			template = ini.GetString(section, entryNamePrefix+"Template", "");
			// An empty or missing Template entry is replaced by "{srcfilepageno}", so after Get
			// the template is never empty, and a blank template saved by Set comes back as that
			// placeholder.
			if (template.IsNullOrEmpty()) {
				template = "{srcfilepageno}";
			}
		}
		public void Set(IniFile ini, string section, string entryNamePrefix) {
			ini.SetBool(section, entryNamePrefix+"Enabled", enabled);
			font.Set(ini, section, entryNamePrefix);
			// The colour is written as eight hex digits, e.g. 0x80FF0000 becomes "80FF0000"; the
			// other Set calls here pass null as the format.
			ini.SetUInt(section, entryNamePrefix+"BackgroundColor", backgroundColor, 0, "{0:X8}");
			ini.SetInt(section, entryNamePrefix+"RotationAngle", rotationAngle, 0, null);
			ini.SetInt(section, entryNamePrefix+"HorPos", (int)horPos, 0, null);
			ini.SetInt(section, entryNamePrefix+"VerPos", (int)verPos, 0, null);
			ini.SetInt(section, entryNamePrefix+"HorOffset", horOffset, 0, null);
			ini.SetInt(section, entryNamePrefix+"VerOffset", verOffset, 0, null);
			ini.SetBool(section, entryNamePrefix+"IgnoreHardMarginsOnPage", ignoreHardMarginsOnPage);
			ini.SetString(section, entryNamePrefix+"Template", template);
		}
	}//class
}
