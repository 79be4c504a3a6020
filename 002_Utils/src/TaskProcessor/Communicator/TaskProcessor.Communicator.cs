/*
 * Settings objects for individual task processing steps, each of which can load itself from a
 * section of an IniFile and save itself back. Most derive from Tp_Base, overriding Get to read and
 * Set to write. The static FromIni methods build a fresh object with its defaults and then call
 * Get, so any missing key leaves the default in place. Assign and Clone copy values between
 * instances, and Equals compares the persisted fields. Several classes keep more than one value
 * under a single entry name, told apart by the trailing position argument, so Get and Set must use
 * the same name and position for each field.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using Utils;

namespace TaskProcessor.Communicator
{
    /// <summary>
    /// Holds a list of available strings and the subset chosen from it; only the chosen subset is
    /// ever persisted.
    /// </summary>
    public class Tp_Sublist : Tp_Base
    {
        /// <summary>
        /// Filled only through the constructors and Assign; Get and Set never read or write it.
        /// </summary>
        public readonly List<string> available = new List<string>();
        public readonly List<string> selected = new List<string>();

        /// <summary>
        /// Joined after the caller's prefix to form the entry key, so the prefix "Job" with the
        /// default name gives "JobSelectedList".
        /// </summary>
        public string entryName = "SelectedList";

        public Tp_Sublist() {}
        public Tp_Sublist(Tp_Sublist rhs)                   { Assign(rhs); }
        public Tp_Sublist(List<string> avail, List<string> select) { Assign(avail, select); }

        public void Clear()
        {
            available.Clear();
            selected.Clear();
        }

        /// <summary>
        /// Replaces both lists with copies of rhs's contents. The string elements are shared, which
        /// is harmless because strings are immutable.
        /// </summary>
        public void Assign(Tp_Sublist rhs)
        {
            Clear();
            if (!rhs.available.IsNullOrEmpty()) available.AddRange(rhs.available);
            if (!rhs.selected .IsNullOrEmpty()) selected .AddRange(rhs.selected );
        }

        /// <summary>
        /// A null or empty sequence leaves the matching list empty after the Clear, so null may be
        /// passed for either side.
        /// </summary>
        public void Assign(IEnumerable<string> avail, IEnumerable<string> select)
        {
            Clear();
            if (!avail .IsNullOrEmpty()) available.AddRange(avail);
            if (!select.IsNullOrEmpty()) selected .AddRange(select);
        }

        //-----------------------------------------------------------------------------------

        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            // With a null default, a missing entry comes back as null, which the check below
            // treats like an empty list.
            List<string> sel = ini.GetStringList(section, entryNamePrefix + entryName, null);
            // When nothing is stored, the current selection is kept rather than cleared, so values
            // set before Get survive.
            if (!sel.IsNullOrEmpty())
            {
                selected.Clear();
                selected.AddRange(sel);
            }
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            // Writes the whole selection, including an empty one, under the same prefixed key that
            // Get reads.
            ini.SetStrings(section, entryNamePrefix + entryName, selected.ToArray());
        }
    }

    /// <summary>
    /// Persisted choice of printers and how jobs are spread among them. Optional per-printer driver
    /// settings are kept as raw byte blobs in devmodes, one for each entry of printers.
    /// </summary>
    public class Tp_PrinterLoadBalancing : Tp_Base
    {
        public bool enabled = false;

        public enum Algorithm
        {
            RoundRobin,
            LeastLoadedPrinter,
            Random,
            LeastLoadedPrinter_pjobs
        }

        /// <summary>
        /// Stored as an integer, so the order of the enum members is part of the saved format;
        /// adding a member anywhere but the end shifts saved values.
        /// </summary>
        public Algorithm algorithm = Algorithm.LeastLoadedPrinter;
        public bool allowTheSamePrinterMultipleSelect = false;
        public bool savePrinterSettings = false;
        public readonly List<string>  printers  = new List<string>();
        /// <summary>
        /// Either empty or the same length as printers, with devmodes[i] belonging to printers[i];
        /// Get enforces this when loading.
        /// </summary>
        public readonly List<byte[]>  devmodes  = new List<byte[]>();

        public Tp_PrinterLoadBalancing() { }
        public Tp_PrinterLoadBalancing(Tp_PrinterLoadBalancing rhs) {Assign(rhs);}

        /// <summary>
        /// Virtual so that derived types can reset their own fields too; it restores the same
        /// defaults as the field initializers.
        /// </summary>
        public virtual void Clear()
        {
            enabled = false;
            algorithm = Algorithm.LeastLoadedPrinter;
            allowTheSamePrinterMultipleSelect = false;
            savePrinterSettings = false;
            printers.Clear();
            devmodes.Clear();
        }

        public void Assign(Tp_PrinterLoadBalancing rhs)
        {
            Clear();
            enabled        = rhs.enabled;
            algorithm      = rhs.algorithm;
            allowTheSamePrinterMultipleSelect = rhs.allowTheSamePrinterMultipleSelect;
            savePrinterSettings = rhs.savePrinterSettings;
            // Strings are shared by reference; adding them one by one fills this instance's
            // readonly list instead of aliasing rhs's list.
            if (!rhs.printers.IsNullOrEmpty()) rhs.printers.ForEach(x => printers.Add(x));
            // Each byte array is copied with ToArray, so editing one instance's devmode bytes
            // cannot change the other's.
            if (!rhs.devmodes.IsNullOrEmpty()) rhs.devmodes.ForEach(x => devmodes.Add(x.ToArray()));
        }

        //-----------------------------------------------------------------------------------

        public static Tp_PrinterLoadBalancing FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            var obj = new Tp_PrinterLoadBalancing();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        /// <summary>
        /// Keys are fixed names in the section and entryNamePrefix is not used here, so one section
        /// holds at most one such setting.
        /// </summary>
        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            enabled   = ini.GetBool(section, "enabled".CapitalizeFirst(), false);
            // The fallback 1 is the position of LeastLoadedPrinter in Algorithm, which matches the
            // field default when the key is absent.
            algorithm = (Algorithm)ini.GetInt(section, "algorithm".CapitalizeFirst(), 1);
            allowTheSamePrinterMultipleSelect = ini.GetBool(section, "allowTheSamePrinterMultipleSelect".CapitalizeFirst(), false);
            savePrinterSettings               = ini.GetBool(section, "savePrinterSettings".CapitalizeFirst(), false);

            // Cleared before reading, so entries left by an earlier Get or Assign never mix with
            // the stored list.
            printers.Clear();
            var prs = ini.GetStringList(section, "printers".CapitalizeFirst(), null);
            if (!prs.IsNullOrEmpty()) printers.AddRange(prs);

            devmodes.Clear();
            // Blobs are loaded only when the saved flag asks for them; otherwise devmodes stays
            // empty.
            if (savePrinterSettings)
            {
                // Reads Devmode_0, Devmode_1 and so on, at most one per printer, and stops at the
                // first missing key.
                for (int i = 0; i < printers.Count; i++)
                {
                    var devmode = ini.GetBytes(section, $"Devmode_{i}");
                    if (devmode == null) break;
                    devmodes.Add(devmode);
                }
                // A partial set cannot be matched to the printers, so it is dropped. With three
                // printers and only Devmode_0 and Devmode_1 present, the loop stops at two and the
                // list is cleared.
                if (printers.Count != devmodes.Count)
                    devmodes.Clear();
            }
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            ini.SetBool(section, "enabled".CapitalizeFirst(), enabled);
            ini.SetInt(section, "algorithm".CapitalizeFirst(), (int)algorithm);
            ini.SetBool(section, "allowTheSamePrinterMultipleSelect".CapitalizeFirst(), allowTheSamePrinterMultipleSelect);
            ini.SetBool(section, "savePrinterSettings".CapitalizeFirst(), savePrinterSettings);

            ini.RemoveKey(section, "printers".CapitalizeFirst());
            ini.SetStringList(section, "printers".CapitalizeFirst(), printers);

            // Deletes Devmode_0, Devmode_1 and onward until RemoveKey reports false, so blobs from
            // an earlier, longer save are gone. If five were stored and two printers remain, all
            // five go before two are rewritten.
            int ind = 0;
            while (ini.RemoveKey(section, $"Devmode_{ind}"))
                ind++;

            // When the flag is off nothing is written back, so the Devmode keys stay deleted and a
            // later Get finds none.
            if (savePrinterSettings)
            {
                // Writes one blob per devmodes entry; Get keeps them only if their count equals
                // the printer count.
                for (int i = 0; i < devmodes.Count; i++)
                    ini.SetBytes(section, $"Devmode_{i}", devmodes[i]);
            }
        }
    }

    /// <summary>
    /// One printer with its raw driver settings and a path to a profile file, saved under fixed key
    /// names.
    /// </summary>
    public class Tp_PrinterProfile : Tp_Base
    {
        public string printerName   = null;
        public byte[] devmode       = null;
        public string profileFilepath = null;

        //-----------------------------------------------------------------------------------
        public bool IsEmpty() => printerName.IsNullOrEmpty();

        /// <summary>
        /// Copies the devmode bytes so the two profiles never share one array; a null devmode stays
        /// null.
        /// </summary>
        public void Assign(Tp_PrinterProfile rhs)
        {
            printerName = rhs.printerName;
            devmode = rhs.devmode?.ToArray();
            profileFilepath = rhs.profileFilepath;
        }
        //-----------------------------------------------------------------------------------

        public static Tp_PrinterProfile FromIni(IniFile ini, string section, string entryNamePrefix = null)
        {
            var obj = new Tp_PrinterProfile();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        /// <summary>
        /// entryNamePrefix is accepted but the keys are fixed, so each profile needs its own
        /// section.
        /// </summary>
        public override void Get(IniFile ini, string section, string entryNamePrefix = null)
        {
            printerName = ini.GetString(section, "PrinterName", "");
            // With no printer name, the stored devmode is ignored and set to null, so a profile
            // without a printer never carries driver settings.
            devmode = printerName.IsNullOrEmpty() ? null : ini.GetBytes(section, "PrinterRawDevmode");
            // A missing path reads as an empty string, not null.
            profileFilepath = ini.GetString(section, "ProfileFilepath", "");
        }

        //-----------------------------------------------------------------------------------
        public override void Set(IniFile ini, string section, string entryNamePrefix = null)
        {
            ini.SetString(section, "PrinterName", printerName);

            // A null devmode is filled from the named printer's current settings before saving.
            // The result stays in the field, so Set can change the object it saves.
            devmode = (devmode == null) ? PrinterWrapper.GetDevmode(printerName) : devmode;
            // When no devmode is available the key is removed, so a blob from an earlier save does
            // not come back through Get.
            if (devmode != null)
                ini.SetBytes(section, "PrinterRawDevmode", devmode);
            else
                ini.RemoveKey(section, "PrinterRawDevmode");

            ini.SetString(section, "ProfileFilepath", profileFilepath);
        }

        /// <summary>
        /// Printer names compare exactly and devmodes by content through
        /// Utils.Func.ByteArrayEquals. File paths treat null and empty as equal, matching Get,
        /// which turns a missing path into "".
        /// </summary>
        public bool Equals(in Tp_PrinterProfile rhs)
        {
            return rhs != null && (
                printerName == rhs.printerName &&
                Utils.Func.ByteArrayEquals(devmode, rhs.devmode) &&
                profileFilepath.NullToEmpty() == rhs.profileFilepath.NullToEmpty()
            );
        }
    }

    public static class Tp_PrinterProfileExtensions
    {
        /// <summary>
        /// True when there is no profile or its printer name is null or empty, so callers can test
        /// a possibly null reference in one call.
        /// </summary>
        public static bool IsNullOrEmpty(this Tp_PrinterProfile ppr) => ppr == null || ppr.IsEmpty();
    }

    /// <summary>
    /// Flag for printing only service pages, optionally limited to a set of file formats, all
    /// stored in one PrintServicePagesOnly entry.
    /// </summary>
    public class Tp_PrintServicePagesOnly : Tp_Base
    {
        public bool enabled = false;
          
        public bool allFormats = true;  
        /// <summary>
        /// Null means no list was stored; Clear and Assign keep null distinct from an empty list.
        /// </summary>
        public List<FileType> selectedFormats = null;

        public Tp_PrintServicePagesOnly() { }
        public Tp_PrintServicePagesOnly(Tp_PrintServicePagesOnly rhs) { Assign(rhs); }

        public virtual void Clear()
        {
            enabled = false;
            allFormats = true;
            selectedFormats = null;
        }

        public void Assign(Tp_PrintServicePagesOnly rhs)
        {
            Clear();
            enabled = rhs.enabled;
            allFormats = rhs.allFormats;
            // A new list is made so that later changes to either instance's format list stay
            // separate.
            selectedFormats = (rhs.selectedFormats == null) ? null : new List<FileType>(rhs.selectedFormats);
        }

        //------------------------------------------------------------------------
        public static Tp_PrintServicePagesOnly FromIni(IniFile ini, string section, string entryNamePrefix = "")
        {
            var obj = new Tp_PrintServicePagesOnly();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        /// <summary>
        /// Position 0 holds enabled, position 1 allFormats and position 2 the format list; the
        /// prefix is not part of the key.
        /// </summary>
        public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            enabled = ini.GetBool(section, "PrintServicePagesOnly", false);
            allFormats = ini.GetBool(section, "PrintServicePagesOnly", true, 1);
            selectedFormats = ini.GetEnumList<FileType>(section, "PrintServicePagesOnly", null, 2);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            // Uses the same three positions as Get, written in the same order.
            ini.SetBool(section, "PrintServicePagesOnly", enabled);
            ini.SetBool(section, "PrintServicePagesOnly", allFormats, 1);
            ini.SetEnumList<FileType>(section, "PrintServicePagesOnly", selectedFormats, 2);
        }
    }

    /// <summary>
    /// A date window of a number of days that ends at a given moment, or at the current time when
    /// no end is set. SetPeriod keeps only whole days, so a 36-hour span stores 1.
    /// </summary>
    public class Tp_DateWithin : Tp_Base
    {
        public int days = 1;
        /// <summary>
        /// Null stands for the current time; Before and IsToday rely on that.
        /// </summary>
        public DateTime? before = null;

        public string entryName = "DateWithin";

        //--------------------------------------------------------------------
        public override void Get(IniFile ini, string section, string entryNamePrefix="")
        {
            // DateTime.MinValue is the stored marker for no end date and is turned back into null
            // here. Set writes that marker for null, so a null value round-trips.
            before = ini.GetNullableDateTime(section, $"{entryNamePrefix}{entryName}", DateTime.MinValue);
            if (before == DateTime.MinValue) before = null;

            // Days live at position 1 of the same entry as the date.
            days = ini.GetInt(section, $"{entryNamePrefix}{entryName}", 1, 1);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetNullableDateTime(section, $"{entryNamePrefix}{entryName}", before ?? DateTime.MinValue);
            ini.SetInt(section, $"{entryNamePrefix}{entryName}", days, 1);
        }
        //--------------------------------------------------------------------
        public void SetPeriod(TimeSpan period)  => days = period.Days;
        public void SetBefore(DateTime? before) => this.before = before;

        /// <summary>
        /// Subtracts the period from the end date. If the result would fall before
        /// DateTime.MinValue, the exception is caught and the current time is returned instead.
        /// With days 7 and before null, the window starts seven days before now.
        /// </summary>
        public DateTime After()  { try { return Before() - Period(); } catch { } return DateTime.Now; }
        public DateTime Before() => before ?? DateTime.Now;
        /// <summary>
        /// TimeSpan.FromDays throws for day counts outside TimeSpan's range; such values fall back
        /// to one day.
        /// </summary>
        public TimeSpan Period() { try { return TimeSpan.FromDays(days); } catch { } return TimeSpan.FromDays(1); }

        /// <summary>
        /// True whenever no fixed end date is set, meaning the window ends at the current time.
        /// </summary>
        public bool IsToday() => before == null;
        //--------------------------------------------------------------------
        public Tp_DateWithin Clone() =>
            new Tp_DateWithin() { days = days, before = before };

        /// <summary>
        /// A null rhs leaves this object unchanged. entryName is not copied, so the key name stays
        /// this instance's own.
        /// </summary>
        public void Assign(in Tp_DateWithin rhs)
        {
            if (rhs != null)
            {
                days = rhs.days;
                before = rhs.before;
            }
        }
    }

    /// <summary>
    /// Rendering options kept as three values of one entry: resolution at position 0, JPEG quality
    /// at 1 and antialiasing at 2.
    /// </summary>
    public class Tp_Rasterization : Tp_Base
    {
        public int resolution = 72; // dpi
        public int jpegQuality = 75;
        public bool useAntialiasing = true;

        public string entryName = "Rasterization";

        //--------------------------------------------------------------------
        public override void Get(IniFile ini, string section, string entryNamePrefix="")
        {
            // The fallbacks match the field initializers, so a missing entry gives the same result
            // as a new object.
            resolution = ini.GetInt(section, $"{entryNamePrefix}{entryName}", 72);
            jpegQuality = ini.GetInt(section, $"{entryNamePrefix}{entryName}", 75, 1);
            useAntialiasing = ini.GetBool(section, $"{entryNamePrefix}{entryName}", true, 2);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetInt(section, $"{entryNamePrefix}{entryName}", resolution);
            ini.SetInt(section, $"{entryNamePrefix}{entryName}", jpegQuality, 1);
            ini.SetBool(section, $"{entryNamePrefix}{entryName}", useAntialiasing, 2);
        }
        //--------------------------------------------------------------------
        public static Tp_Rasterization FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            var obj = new Tp_Rasterization();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        /// <summary>
        /// entryName is not copied, so the clone uses the default name.
        /// </summary>
        public Tp_Rasterization Clone() =>
            new Tp_Rasterization() { resolution = resolution, jpegQuality = jpegQuality, useAntialiasing = useAntialiasing };

        /// <summary>
        /// A null rhs leaves this object unchanged.
        /// </summary>
        public void Assign(in Tp_Rasterization rhs)
        {
            if (rhs != null)
            {
                resolution = rhs.resolution;
                jpegQuality = rhs.jpegQuality;
                useAntialiasing = rhs.useAntialiasing;
            }
        }
    }

    /// <summary>
    /// Font description that saves its eight fields as positions 0 to 7 of one entry named prefix
    /// plus "Font". Unlike the other classes here, it does not derive from Tp_Base.
    /// </summary>
    public class Tp_Font
    {
        public string family = "Consolas";
        public decimal size = 11.0m;
        public int weight = FW.NORMAL;
        public bool italic = false;
        public bool underline = false;
        public uint color = 0xFF000000;

        /// <summary>
        /// The unit in which size is measured, stored as its integer value.
        /// </summary>
        public Measurement.LengthUnit sizeUnit = Measurement.LengthUnit.Point72;
        public CharacterSet charSet = CharacterSet.DEFAULT_CHARSET;

        /// <summary>
        /// Only weights at BOLD or above count as bold. A weight between NORMAL and BOLD,
        /// for example a semibold value, reads as not bold. SetBold(true) sets EXTRABOLD so that
        /// the round trip holds.
        /// </summary>
        public bool IsBold => weight >= FW.BOLD;

        /// <summary>
        /// Setting false drops any earlier weight to NORMAL, so a semibold weight does not survive
        /// SetBold(false).
        /// </summary>
        public void SetBold(bool bold) => weight = bold ? FW.EXTRABOLD : FW.NORMAL;

        /// <summary>
        /// The decimal separator is forced to a dot so the text is the same under any culture: a
        /// size of 11.5 prints as "11.5" even where ToString gives "11,5". Boldness shows as
        /// IsBold, not as the raw weight.
        /// </summary>
        public override string ToString() => $"{family}, {size.ToString().Replace(',', '.')}, {sizeUnit}, {IsBold}, {italic}, {underline}, 0x{color.ToString("X8")}, {charSet}";

        public static Tp_Font FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            var obj = new Tp_Font();
            obj.Get(in ini, section, entryNamePrefix);
            return obj;
        }

        /// <summary>
        /// Copies every field; Assign does the same into an existing object.
        /// </summary>
        public Tp_Font Clone()
        {
            var dst = new Tp_Font ();
            dst.family    = family;
            dst.size      = size;
            dst.sizeUnit  = sizeUnit;

            dst.weight    = weight;
            dst.italic    = italic;
            dst.underline = underline;

            dst.color     = color;
            dst.charSet   = charSet;
            return dst;
        }

        /// <summary>
        /// The position order here must match Set: family 0, size 1, weight 2, italic 3, underline
        /// 4, color 5, unit 6, character set 7.
        /// </summary>
        public void Get(in IniFile ini, string section, string entryNamePrefix)
        {
            var fontEntryName = entryNamePrefix + "Font";
            family        =         ini.GetString(section, fontEntryName, "Consolas");
            size          = (decimal)ini.GetDecimal(section, fontEntryName, 11.0m, 1);

            weight        =         ini.GetInt   (section, fontEntryName, FW.NORMAL, 2);
            italic        =         ini.GetBool  (section, fontEntryName, false, 3);
            underline     =         ini.GetBool  (section, fontEntryName, false, 4);

            color         =         ini.GetUInt   (section, fontEntryName, 0xFF000000, 5);
            // Both enums are stored as integers, so renumbering either enum changes what saved
            // files mean.
            sizeUnit      = (Measurement.LengthUnit)ini.GetInt(section, fontEntryName, (int)Measurement.LengthUnit.Point72, 6);
            charSet       =   (CharacterSet)ini.GetInt(section, fontEntryName, (int)CharacterSet.DEFAULT_CHARSET, 7);
        }

        public void Set(IniFile ini, string section, string entryNamePrefix)
        {
            var fontEntryName = entryNamePrefix + "Font";
            ini.SetString(section, fontEntryName, family);
            ini.SetDecimal (section, fontEntryName, size,  1);

            ini.SetInt(section, fontEntryName, weight, 2);
            ini.SetBool(section, fontEntryName, italic, 3);
            ini.SetBool(section, fontEntryName, underline, 4);

            // Color is written as eight hexadecimal digits.
            ini.SetUInt(section, fontEntryName, color,          5, "{0:X8}");
            ini.SetInt (section, fontEntryName, (int)sizeUnit,  6);
            ini.SetInt (section, fontEntryName, (int)charSet,   7);
        }

        public void Assign(in Tp_Font rhs)
        {
            if (rhs != null)
            {
                family    = rhs.family;
                size      = rhs.size;
                sizeUnit  = rhs.sizeUnit;

                weight    = rhs.weight;
                italic    = rhs.italic;
                underline = rhs.underline;

                color     = rhs.color;
                charSet   = rhs.charSet;
            }
        }

        /// <summary>
        /// Compares the raw weight, so two fonts that both count as bold but have different weights
        /// are not equal.
        /// </summary>
        public bool Equals(in Tp_Font rhs) =>
            rhs != null && (
              family    == rhs.family  &&
              size      == rhs.size    &&
              sizeUnit  == rhs.sizeUnit &&

              weight    == rhs.weight  &&
              italic    == rhs.italic  &&
              underline == rhs.underline &&

              color     == rhs.color   &&
              charSet   == rhs.charSet
            );

        /// <summary>
        /// Builds the flags by OR-ing Bold, Italic and Underline onto Regular; a weight below BOLD
        /// adds no Bold flag.
        /// </summary>
        public FontStyle ToSystemDrawingFontStyle()
        {
            var style = FontStyle.Regular;
            if (IsBold)
                style |= FontStyle.Bold;
            if (italic)
                style |= FontStyle.Italic;
            if (underline)
                style |= FontStyle.Underline;
 
            return style;
        }
    }

    /// <summary>
    /// One drawing step applied to selected pages, chosen by Command, with its position, size,
    /// colors and pen width saved under separate prefixed keys.
    /// </summary>
    public class Tp_PagePainter : Tp_Base
    {
        public enum Command { FillRectangle, DrawRectangle, Rectangle };

        /// <summary>
        /// The page selection is kept as stored text and is not parsed here.
        /// </summary>
        public string pageRange = "all";

        public Command command = Command.FillRectangle;

        public decimal penWidth       = 1.0m;
        public uint    penColor       = 0xFF000000;
        public uint    brushColor     = 0xFFFFFFFF;

        public decimal x = 0.0m;
        public decimal y = 0.0m;
        public decimal width  = 0.0m;
        public decimal height = 0.0m;
        public decimal roundRadius = 0.0m;
        public Measurement.LengthUnit units = Measurement.LengthUnit.Percent;

        public bool zOrderForeground = true;

        //------------------------------------------------------------------------
        public static Tp_PagePainter FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            var obj = new Tp_PagePainter();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        public Tp_PagePainter Clone() =>
            new Tp_PagePainter()
            {
                pageRange = pageRange,
                command   = command,
                penColor  = penColor,
                brushColor = brushColor,
                penWidth  = penWidth,
                x = x,
                y = y,
                width  = width,
                height = height,
                roundRadius = roundRadius,
                units = units,
                zOrderForeground = zOrderForeground
            };

        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            pageRange  =               ini.GetString(section, entryNamePrefix + "PageRange", "all");
            // Command is stored as its integer value, so the order of the Command members is part
            // of the saved format.
            command    = (Command)     ini.GetInt   (section, entryNamePrefix + "Command", (int)Command.FillRectangle);

            penColor   =               ini.GetUInt  (section, entryNamePrefix + "PenColor",   0xFF000000);
            brushColor =               ini.GetUInt  (section, entryNamePrefix + "BrushColor", 0xFFFFFFFF);
            penWidth   = (decimal)     ini.GetDecimal (section, entryNamePrefix + "PenWidth", 1.0m);

            // x, y, width and height are positions 0 to 3 of the Rect entry, in the order that Set
            // writes them as one array.
            x          = (decimal)     ini.GetDecimal (section, entryNamePrefix + "Rect", 0.0m, 0);
            y          = (decimal)     ini.GetDecimal (section, entryNamePrefix + "Rect", 0.0m, 1);
            width      = (decimal)     ini.GetDecimal (section, entryNamePrefix + "Rect", 0.0m, 2);
            height     = (decimal)     ini.GetDecimal (section, entryNamePrefix + "Rect", 0.0m, 3);

            roundRadius= (decimal)     ini.GetDecimal (section, entryNamePrefix + "RoundRadius", 0.0m);
            // When the key is missing, the raw integer 1 is cast to the unit enum.
            units      =(Measurement.LengthUnit)ini.GetInt (section, entryNamePrefix + "Units", 1);
            zOrderForeground = ini.GetBool(section, entryNamePrefix + "ZOrderForeground", true);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            ini.SetString(section, entryNamePrefix + "PageRange", pageRange);
            ini.SetInt   (section, entryNamePrefix + "Command",   (int)command);

            // Both colors are written as eight hexadecimal digits at position 0.
            ini.SetUInt   (section, entryNamePrefix + "PenColor", penColor, 0, "{0:X8}");
            ini.SetUInt   (section, entryNamePrefix + "BrushColor", brushColor, 0, "{0:X8}");
            ini.SetDecimal  (section, entryNamePrefix + "PenWidth", penWidth);

            // The four rectangle values go out together; changing the array order would swap them
            // on the next Get.
            ini.SetDecimals (section, entryNamePrefix + "Rect", new decimal[] { x, y, width, height } );
            ini.SetDecimal  (section, entryNamePrefix + "RoundRadius", roundRadius);
            ini.SetInt    (section, entryNamePrefix + "Units", (int)units);
            ini.SetBool   (section, entryNamePrefix + "ZOrderForeground", zOrderForeground);
        }

        public void Assign(in Tp_PagePainter rhs)
        {
            if (rhs != null)
            {
                pageRange = rhs.pageRange;
                command   = rhs.command;

                penColor  = rhs.penColor;
                brushColor = rhs.brushColor;
                penWidth  = rhs.penWidth;

                x = rhs.x;
                y = rhs.y;
                width  = rhs.width;
                height = rhs.height;
                
                roundRadius = rhs.roundRadius;
                units = rhs.units;
                zOrderForeground = rhs.zOrderForeground;
            }
        }

        /// <summary>
        /// Decimal fields compare by value, so 1.0 and 1.00 count as equal.
        /// </summary>
        public bool Equals(in Tp_PagePainter rhs) =>
            rhs != null && (
              pageRange == rhs.pageRange &&
              command   == rhs.command &&

              penColor == rhs.penColor &&
              brushColor == rhs.brushColor &&
              penWidth == rhs.penWidth &&

              x           == rhs.x &&
              y           == rhs.y &&
              width       == rhs.width &&
              height      == rhs.height &&

              roundRadius == rhs.roundRadius &&
              units       == rhs.units &&
              zOrderForeground == rhs.zOrderForeground
            );
    }

    /// <summary>
    /// Rotation of selected pages by an angle, with a background fill. All keys carry the prefix
    /// except Interpolate.
    /// </summary>
    public class Tp_RotatePages : Tp_Base
    {
        public string pageRange = "all";
        public int    angle    = 0;
        public bool   rotationClockwise = true;
        /// <summary>
        /// Written as sixteen hexadecimal digits; the default sets every bit.
        /// </summary>
        public ulong  backgroundColor = ulong.MaxValue;
        public bool   interpolate = true;

        //------------------------------------------------------------------------
        public static Tp_RotatePages FromIni(IniFile ini, string section, string entryNamePrefix="")
        {
            var obj = new Tp_RotatePages();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        public Tp_RotatePages Clone() =>
            new Tp_RotatePages()
            {
                pageRange   = pageRange,
                angle       = angle,
                rotationClockwise = rotationClockwise,
                backgroundColor   = backgroundColor,
                interpolate = interpolate
            };

        public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            pageRange        =         ini.GetString(section, entryNamePrefix + "PageRange", "all");
            angle            = (int)   ini.GetInt   (section, entryNamePrefix + "Angle", 0);
            rotationClockwise=         ini.GetBool  (section, entryNamePrefix + "RotationClockwise", true);
            backgroundColor  =         ini.GetULong (section, entryNamePrefix + "BackgroundColor", ulong.MaxValue);
            // Interpolate is read and written without the prefix, so every prefix in the same
            // section shares one value.
            interpolate      =         ini.GetBool  (section, "Interpolate", true);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetString(section, entryNamePrefix + "PageRange", pageRange);
            ini.SetInt   (section, entryNamePrefix + "Angle", angle);
            ini.SetBool  (section, entryNamePrefix + "RotationClockwise", rotationClockwise);
            ini.SetULong (section, entryNamePrefix + "BackgroundColor", backgroundColor, 0, "{0:X16}");
            ini.SetBool  (section, "Interpolate", interpolate);
        }

        public void Assign(in Tp_RotatePages rhs)
        {
            if (rhs != null)
            {
                pageRange  = rhs.pageRange;
                angle      = rhs.angle;
                rotationClockwise = rhs.rotationClockwise;
                backgroundColor   = rhs.backgroundColor;
                interpolate       = rhs.interpolate;
            }
        }

        public bool Equals(in Tp_RotatePages rhs) =>
            rhs != null && (
              pageRange     == rhs.pageRange &&
              angle         == rhs.angle &&
              rotationClockwise == rhs.rotationClockwise &&
              backgroundColor   == rhs.backgroundColor &&
              interpolate       == rhs.interpolate
            );
    }


    /// <summary>
    /// Automatic cropping of selected pages against a background color, within a tolerance.
    /// </summary>
    public class Tp_AutoCrop : Tp_Base
    {
        public string pageRange = "all";
        public ulong  backgroundColor = ulong.MaxValue;
        public decimal tolerance = 0.0m;

        //------------------------------------------------------------------------
        public static Tp_AutoCrop FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            var obj = new Tp_AutoCrop();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        public Tp_AutoCrop Clone() =>
            new Tp_AutoCrop()
            {
                pageRange = pageRange,
                backgroundColor = backgroundColor,
                tolerance = tolerance
            };

        public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            pageRange        =         ini.GetString(section, entryNamePrefix + "PageRange", "all");
            backgroundColor  =         ini.GetULong (section, entryNamePrefix + "BackgroundColor", ulong.MaxValue);
            // Tolerance, like Interpolate above, uses a fixed key without the prefix.
            tolerance        = (decimal) ini.GetDecimal(section, "Tolerance", 0.0m);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetString(section, entryNamePrefix + "PageRange", pageRange);
            ini.SetULong (section, entryNamePrefix + "BackgroundColor", backgroundColor, 0, "{0:X16}");
            ini.SetDecimal (section, "Tolerance", tolerance);
        }

        public void Assign(in Tp_AutoCrop rhs)
        {
            if (rhs != null)
            {
                pageRange = rhs.pageRange;
                backgroundColor = rhs.backgroundColor;
                tolerance = rhs.tolerance;
            }
        }

        public bool Equals(in Tp_AutoCrop rhs) =>
            rhs != null && (
              pageRange       == rhs.pageRange &&
              backgroundColor == rhs.backgroundColor &&
              tolerance       == rhs.tolerance
            );
    }

    /// <summary>
    /// Crop or resize of selected pages, described by four edge values plus dpi, a mode flag and
    /// units.
    /// </summary>
    public class Tp_CropSizeto : Tp_Base
    {
        public string pageRange = "all";

        public ulong backgroundColor = ulong.MaxValue;
        public decimal left = 0.0m, top = 0.0m, right = 0.0m, bottom = 0.0m;

        /// <summary>
        /// width and height share storage with right and bottom, so setting width to 50 also makes
        /// right 50.
        /// </summary>
        public decimal width  { get => right;  set => right = value; }
        public decimal height { get => bottom; set => bottom = value; }

        /// <summary>
        /// Kept at 54 or more whenever it is read from or written to the ini.
        /// </summary>
        public decimal dpi = 96.0m;
        public bool marginsMode = true;

        /// <summary>
        /// The fallback units Get uses when no Units key exists. Clone and Assign do not copy it
        /// and Equals does not compare it, so it stays whatever the target instance had.
        /// </summary>
        public Measurement.LengthUnit def_units = Measurement.LengthUnit.Percent;
        public Measurement.LengthUnit units = Measurement.LengthUnit.Percent;

        //------------------------------------------------------------------------
        public static Tp_CropSizeto FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            var obj = new Tp_CropSizeto();
            obj.Get(ini, section, entryNamePrefix);
            return obj;
        }

        public Tp_CropSizeto Clone() =>
            new Tp_CropSizeto()
            {
                pageRange = pageRange,
                backgroundColor = backgroundColor,
                left = left,
                top = top,
                right = right,
                bottom = bottom,
                dpi = dpi,
                marginsMode = marginsMode,
                units = units
            };

        public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            pageRange        =         ini.GetString(section, entryNamePrefix + "PageRange", "all");
            backgroundColor  =         ini.GetULong (section, entryNamePrefix + "BackgroundColor", ulong.MaxValue);
            // Rect, Dpi, MarginsMode and Units use fixed keys; only PageRange and BackgroundColor
            // carry the prefix.
            left             = (decimal)ini.GetDecimal (section, "Rect", 0.0m, 0);
            top              = (decimal)ini.GetDecimal (section, "Rect", 0.0m, 1);
            right            = (decimal)ini.GetDecimal (section, "Rect", 0.0m, 2);
            bottom           = (decimal)ini.GetDecimal (section, "Rect", 0.0m, 3);
            dpi              = (decimal)ini.GetDecimal (section, "Dpi", 96.0m);
            // A stored dpi below 54 is raised, so a saved 30 loads as 54.
            if (dpi < 54.0m) dpi = 54.0m;
            marginsMode      =         ini.GetBool  (section, "MarginsMode", true);
            units            = (Measurement.LengthUnit)ini.GetInt(section, "Units", (int)def_units);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetString(section, entryNamePrefix + "PageRange", pageRange);
            ini.SetULong (section, entryNamePrefix + "BackgroundColor", backgroundColor, 0, "{0:X16}");
            ini.SetDecimals(section, "Rect", new decimal[] { left, top, right, bottom } );
            // The clamp applies only to the written value; the field keeps whatever was assigned.
            ini.SetDecimal (section, "Dpi", (dpi < 54.0m) ? 54.0m : dpi);
            ini.SetBool  (section, "MarginsMode", marginsMode);
            ini.SetInt   (section, "Units", (int)units);
        }

        public void Assign(in Tp_CropSizeto rhs)
        {
            if (rhs != null)
            {
                this.pageRange = rhs.pageRange;

                this.backgroundColor = rhs.backgroundColor;
                this.left = rhs.left;
                this.top = rhs.top;
                this.right = rhs.right;
                this.bottom = rhs.bottom;
                this.dpi = rhs.dpi;
                this.marginsMode = rhs.marginsMode;
                this.units = rhs.units;
            }
        }

        public bool Equals(in Tp_CropSizeto rhs) =>
            rhs != null && (
              pageRange       == rhs.pageRange &&
              backgroundColor == rhs.backgroundColor &&
              left    == rhs.left   &&
              top     == rhs.top    &&
              right   == rhs.right  &&
              bottom  == rhs.bottom &&
              dpi     == rhs.dpi    &&
              marginsMode == rhs.marginsMode  &&
              units == rhs.units
            );
    }
}
