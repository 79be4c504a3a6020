/*
 * Reads rotData from the given INI section into a new picker control that becomes Dialog, and
 * SaveToIni later writes it back to the same stored section.
 */
using System.Linq;
using Utils;
using Utils.Controls;

namespace TaskProcessor.Communicator {
    public class RotatePages_CustomDialogData : CustomDialogData {

        protected readonly string section;

        public RotatePages_CustomDialogData(in IniFile from, string section)
		{
            this.section = section;

            RotatePages_PickerControl p = new RotatePages_PickerControl();
            p.rotData.Get(from, section, "");
            Dialog = p;
            Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
        }

        public override void SaveToIni(IniFile ini)
        {
            // Writes nothing if Dialog no longer holds a RotatePages_PickerControl.
            if (Dialog is RotatePages_PickerControl p) {
                p.rotData.Set(ini, section, "");
            }
        }
    }
}
