/*
 * Wraps a single ini key with its display text and writes that key back into the item's section
 * when saving.
 */
namespace Utils.Controls
{
    public class ReadOnlyEntryItem : ItemBase
    {
        public IniFile.IniKey Entry { get; set; }

        public string Text { get; set; }

        public override string DisplayValue { get { return Text; } }

        public override void SaveToIni(IniFile ini)
        {
            // The stored key is written as a whole, so Name plays no part here.
            ini.SetKey(Section, Entry);
        }

        public override ItemBase Clone()
        {
            var item = new ReadOnlyEntryItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as ReadOnlyEntryItem;
            if (item != null)
            {
                // A new key is filled from the source key, so the clone holds its own key object.
                Entry = new IniFile.IniKey();
                Entry.CopyFrom(item.Entry);
                Text = item.Text;
            }
        }
    }
}
