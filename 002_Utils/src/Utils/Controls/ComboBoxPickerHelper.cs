using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Utils.Controls
{
	/// <summary>
	/// Ties a picker ComboBox to the parts of its template: the drop-down Popup and the element
	/// in it that takes the keyboard while it is open (so Enter and Escape reach the picker).
	/// </summary>
	public class ComboBoxPickerHelper
	{
		public ComboBox ComboBox { get; private set; }
		public Popup Popup { get; private set; }
		public FrameworkElement DropDown { get; private set; }

		public void Set(ComboBox comboBox, string popupName, string dropDownName)
		{
			ComboBox = comboBox;
			comboBox.ApplyTemplate();
			Popup = comboBox.Template?.FindName(popupName, comboBox) as Popup;
			DropDown = comboBox.Template?.FindName(dropDownName, comboBox) as FrameworkElement;
			if (Popup != null && DropDown != null)
			{
				DropDown.Focusable = true;
				Popup.Opened += (s, e) => Keyboard.Focus(DropDown);
			}
		}
	}
}
