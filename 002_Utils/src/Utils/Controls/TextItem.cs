/*
 * Item holding a free-text value, which is saved to the INI file under its Section and Name; Clone
 * builds a new TextItem and copies base state and then Text through Assign.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Threading;

namespace Utils.Controls
{
    public class TextItem : ItemBase
    {
        public string Text { get; set; }

        public override void SaveToIni(IniFile ini)
        {
            ini.SetString(Section, Name, Text, 0);
        }

        public override ItemBase Clone()
        {
            TextItem rhsics = new TextItem();
            rhsics.Assign(this);
            return rhsics;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);

            // Assign accepts any ItemBase, but Text is copied only when rhs is a TextItem.
            TextItem rhscics = rhs as TextItem;
            if (rhscics != null)
            {
                this.Text = rhscics.Text;
            }
        }
    }
}
