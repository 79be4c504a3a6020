/*
 * Reads the Print section's MaxCopiesPerJob value from an INI file into a picker control, and
 * SaveToIni writes the picker's value back under the same section and key.
 */
using Utils;
using Utils.Controls;

namespace TaskProcessor.Communicator
{
    public class MaxCopiesPerJob_CustomDialogData : CustomDialogData
    {
        public MaxCopiesPerJob_CustomDialogData(in IniFile from, int defaultValue = 0)
        {
            Dialog = new MaxCopiesPerJob_PickerControl()
            {
                Value = from.GetInt("Print", "MaxCopiesPerJob", defaultValue, 0),
                DefaultValue = defaultValue
            };
            // Runs after the initializer, so the picker already holds both the loaded value and
            // its default.
            Dialog.UpdateData(Utils.Controls.CustomDialogPickerBase.ActualData.Save);
        }

        public override void SaveToIni(IniFile ini)
        {
            if (Dialog is MaxCopiesPerJob_PickerControl p)
            {
                ini.SetInt("Print", "MaxCopiesPerJob", p.Value, 0, null);
            }
        }
    }
}
