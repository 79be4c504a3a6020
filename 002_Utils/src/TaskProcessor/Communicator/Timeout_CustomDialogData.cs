/*
 * Wraps three timeout values kept under one INI section and entry in a picker control, either read
 * from the file or passed in directly, and writes all three back on save. Each value is addressed
 * by a trailing index, 0 for response, 1 for task and 2 for task list, in both reading and
 * writing.
 */
using Utils;
using Utils.Controls;

namespace TaskProcessor.Communicator
{
    public class Timeout_CustomDialogData : CustomDialogData
    {
        /// <summary>
        /// Kept so SaveToIni writes to the same section and entry the values were read from.
        /// </summary>
        private readonly string section;
        private readonly string entry;

        public Timeout_CustomDialogData(in IniFile from, bool showTaskListTimeout, string section, string entry, decimal def_response, decimal def_task, decimal def_taskList)
        {
            this.section = section;
            this.entry = entry;

            Dialog = new Timeout_PickerControl()
            {
                Value1 = from.GetDecimal(section, entry, def_response, 0),
                DefaultValue1 = def_response,
                Value2 = from.GetDecimal(section, entry, def_task, 1),
                DefaultValue2 = def_task,
                Value3 = from.GetDecimal(section, entry, def_taskList, 2),
                DefaultValue3 = def_taskList,
                ShowTaskListTimeout = showTaskListTimeout
            };
            Dialog.UpdateData(Utils.Controls.CustomDialogPickerBase.ActualData.Save);
        }

        /// <summary>
        /// Builds from given values without reading a file, and leaves ShowTaskListTimeout at the
        /// control's own default. With the parameter defaults, the task-list default is 1440 * 7 =
        /// 10080.
        /// </summary>
        public Timeout_CustomDialogData(decimal t1, decimal t2, decimal t3, string section, string entry, decimal def_response = 5, decimal def_task = 100, decimal def_taskList = 1440 * 7)
        {
            this.section = section;
            this.entry = entry;

            Dialog = new Timeout_PickerControl()
            {
                Value1 = t1,
                DefaultValue1 = def_response,
                Value2 = t2,
                DefaultValue2 = def_task,
                Value3 = t3,
                DefaultValue3 = def_taskList
            };
            Dialog.UpdateData(Utils.Controls.CustomDialogPickerBase.ActualData.Save);
        }

        public override void SaveToIni(IniFile ini)
        {
            if (Dialog is Timeout_PickerControl p)
            {
                ini.SetDecimal(section, entry, p.Value1, 0);
                ini.SetDecimal(section, entry, p.Value2, 1);
                ini.SetDecimal(section, entry, p.Value3, 2);
            }
        }
    }
}
