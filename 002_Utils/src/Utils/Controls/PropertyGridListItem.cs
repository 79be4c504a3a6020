/*
 * Holds a nested property list, a result ini and a title function. It saves the result's text form
 * as bytes under one key.
 */
using System;
using System.Text;

namespace Utils.Controls
{
    public class PropertyGridListItem : ItemBase
    {
        public PropertyItemList SubGrid { get; set; }

        public IniFile Result { get; set; }

        public Func<IniFile, string> MakeTitle { get; set; }

        public override void SaveToIni(IniFile ini)
        {
            if (Result != null)
            {
                // Encoding.Unicode is little-endian UTF-16, so each character takes two bytes.
                // When there is no Result, nothing is written.
                ini.SetBytes(Section, Name, Encoding.Unicode.GetBytes(Result.ToString()));
            }
        }

        public override ItemBase Clone()
        {
            var item = new PropertyGridListItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as PropertyGridListItem;
            if (item != null)
            {
                // The sub-list and result are duplicated through their own Clone and CloneFiltered
                // methods, while the title delegate is shared.
                SubGrid = item.SubGrid.Clone();
                Result = item.Result?.CloneFiltered() ?? null;
                MakeTitle = item.MakeTitle;
            }
        }
    }
}
