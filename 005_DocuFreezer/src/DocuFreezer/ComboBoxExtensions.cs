using System;
using System.Globalization;
using System.Windows.Controls;

namespace DocuFreezer
{
    /// <summary>
    /// The value of a combo box's selected item: the Tag of the selected ComboBoxItem.
    /// </summary>
    internal static class ComboBoxExtensions
    {
        /// <summary>The selected item's tag as text; defaultValue when nothing is selected.</summary>
        public static string GetStringBySelectedTag(this ComboBox comboBox, string defaultValue)
        {
            object tag = (comboBox.SelectedItem as ComboBoxItem)?.Tag;
            return tag == null ? defaultValue : Convert.ToString(tag, CultureInfo.InvariantCulture);
        }

        /// <summary>The selected item's tag as a number (an enum tag gives its value); 0 when nothing is selected.</summary>
        public static int GetIntBySelectedTag(this ComboBox comboBox)
        {
            object tag = (comboBox.SelectedItem as ComboBoxItem)?.Tag;
            if (tag == null)
                return 0;
            if (tag is Enum)
                return Convert.ToInt32(tag, CultureInfo.InvariantCulture);
            int value;
            return int.TryParse(Convert.ToString(tag, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : 0;
        }
    }
}
