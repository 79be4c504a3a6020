/*
 * Holds a paper size together with a length unit. It compares the size against an optional default
 * through their text forms and lets the size object write itself into the ini file.
 */
using System.Windows;

namespace Utils.Controls
{
    public class PaperSizeItem : ItemBase
    {
        public Paper.PageSize PaperSize { get; set; }

        public Paper.PageSize DefaultPaperSize { get; set; }

        public Measurement.LengthUnit Unit { get; set; }

        public Visibility DefaultRbtVisibility { get; set; }

        public override string DisplayValue { get { return PaperSize?.ToString() ?? ""; } }

        public override bool IsDefault
        {
            // Equality is by ToString, so two sizes with the same text are equal. A null PaperSize
            // never matches a set default.
            get { return DefaultPaperSize == null || DefaultPaperSize.ToString() == PaperSize?.ToString(); }
        }

        public override void SaveToIni(IniFile ini)
        {
            // When no paper size is set, nothing is written.
            PaperSize?.SetToIni(ini, Section, Name);
        }

        public override ItemBase Clone()
        {
            var item = new PaperSizeItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as PaperSizeItem;
            if (item != null)
            {
                // The clone holds the same paper size reference as the source.
                PaperSize = item.PaperSize;
                Unit = item.Unit;
                DefaultRbtVisibility = item.DefaultRbtVisibility;
            }
        }
    }
}
