namespace Utils.Controls
{
    public class ReadOnlyEntryItem : ItemBase
    {
        /// <summary>
        /// The entry is written back whole, under the item's section.
        /// </summary>
        public IniFile.Entry Entry { get; set; }

        public string Text { get; set; }

        public override string DisplayValue { get { return Text; } }

        public override void SaveToIni(IniFile ini)
        {
            ini.SetEntry(Section, Entry);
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
                // A fresh entry is made so the copy can be changed without touching the source's
                // entry.
                Entry = new IniFile.Entry();
                Entry.Assign(item.Entry);
                Text = item.Text;
            }
        }
    }
}
