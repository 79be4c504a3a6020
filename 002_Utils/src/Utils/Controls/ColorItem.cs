/*
 * Holds a color setting, shows it as an eight-digit hex value and writes it to an ini file, either
 * as a 32-bit value or widened to 64 bits depending on Format.
 */
using System.Windows.Media;
using Utils.Gfx;

namespace Utils.Controls
{
    public class ColorItem : ItemBase
    {
        public Color SelectedColor { get; set; }

        public Color? DefaultColor { get; set; }

        public override string DisplayValue { get { return "0x" + SelectedColor.ToUint().ToString("X8"); } }

        public override bool IsDefault
        {
            // With no default set, the color always counts as default; otherwise the two colors
            // must be equal.
            get { return DefaultColor == null || SelectedColor == DefaultColor; }
        }

        public override void SaveToIni(IniFile ini)
        {
            // Only the exact Format "uint" stores 32 bits; any other Format, null included, stores
            // the 64-bit conversion as sixteen hex digits.
            if ("uint" == Format)
            {
                ini.SetUInt(Section, Name, SelectedColor.ToUint(), format: "{0:X8}");
            }
            else
            {
                ini.SetULong(Section, Name, Rgb.RGBA32_2_RGBA64(SelectedColor.ToUint()), format: "{0:X16}");
            }
        }

        public override ItemBase Clone()
        {
            var item = new ColorItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as ColorItem;
            if (item != null)
            {
                SelectedColor = item.SelectedColor;
                DefaultColor = item.DefaultColor;
            }
        }
    }
}
