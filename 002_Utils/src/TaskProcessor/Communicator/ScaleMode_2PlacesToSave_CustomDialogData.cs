/*
 * Extends the scale-mode dialog data so that saving writes the chosen scale mode and zoom twice:
 * once through the base class, and again as ExportScaleMode and ExportZoomPercent in the same
 * section.
 */
using Utils;
using Utils.Controls;

namespace TaskProcessor.Communicator
{
    public class ScaleMode_2PlacesToSave_CustomDialogData : ScaleMode_CustomDialogData
    {
        public ScaleMode_2PlacesToSave_CustomDialogData(in IniFile from, string section, string en_scale, string en_zoom, ScaleMode defValue)
            : base(from: from, section: section, en_scale: en_scale, en_zoom: en_zoom, defValue: defValue) { }

        public override void SaveToIni(IniFile ini)
        {
            base.SaveToIni(ini);

            if (Dialog is ScaleMode_PickerControl p)
            {
                // Stored as the enum's integer value.
                ini.SetInt(section, "ExportScaleMode", (int)p.ScaleMode, 0, null);
                ini.SetInt(section, "ExportZoomPercent", p.ZoomPercent, 0, null);
            }
        }
    }
}
