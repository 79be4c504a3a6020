/*
 * Holds four decimal margins, compares them with an optional default margin object and shows them
 * as a comma-separated list. Saving writes each side under the same section and name, passing
 * positions 0 through 3 for left, top, right and bottom.
 */
using System;
using TaskProcessor.Communicator;

namespace Utils.Controls
{
    public class MarginItem : ItemBase
    {
        public decimal Left { get; set; }

        public decimal Top { get; set; }

        public decimal Right { get; set; }

        public decimal Bottom { get; set; }

        public Tp_Margins DefaultMargins { get; set; }

        public override string DisplayValue
        {
            // For margins 10, 5, 10, 5 this yields "10, 5, 10, 5". Decimals keep their scale, so
            // 10.0 shows as "10.0".
            get { return String.Format("{0}, {1}, {2}, {3}", Left, Top, Right, Bottom); }
        }

        public override bool IsDefault
        {
            get
            {
                // Every side must match exactly. With no default object, the margins always count
                // as default.
                return DefaultMargins == null || (Left == DefaultMargins.left && Top == DefaultMargins.top && Right == DefaultMargins.right && Bottom == DefaultMargins.bottom);
            }
        }

        public override void SaveToIni(IniFile ini)
        {
            ini.SetDecimal(Section, Name, Left, 0);
            ini.SetDecimal(Section, Name, Top, 1);
            ini.SetDecimal(Section, Name, Right, 2);
            ini.SetDecimal(Section, Name, Bottom, 3);
        }

        public override ItemBase Clone()
        {
            var item = new MarginItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as MarginItem;
            if (item != null)
            {
                Left = item.Left;
                Top = item.Top;
                Right = item.Right;
                Bottom = item.Bottom;
            }
        }
    }
}
