using System;
using System.Collections.Generic;

using Utils;

namespace TaskProcessor.Communicator
{
    // adds, rotate, autorotate
    public static class EditOperationsHelper
    {

        /// <summary>
        /// A section name has the form "EditOper_&lt;n&gt;_&lt;ProcId&gt;", and the text after the
        /// second underscore is parsed as the enum name.
        /// </summary>
        public static bool TryGetProcId(string sectionName, out ProcId procId)
        {
            procId = ProcId.Undefined;

            try
            {
                // Do not do "EnumString<ProcId>()" here, cause then two options "AddWatermark" and "AddTextWatermark" are 
                // both Enum.TryParse<ProcId>() compatible and that leads to wrong behavior:
                // I take the first Enum.TryParse<ProcId>() compatible option from "ProcId" and that is "AddWatermark" not "AddTextWatermark".
                // EnumString class has a sort by string length feature, so the longer string will overwrite the initially shorter one in Dictionary
                // Pity that EnumString has a Dictionary but no "Dictionary.Update(key,val)" or "Dictionary.Add(key,val,bAllowOverwrite)".
                if (Enum.TryParse<ProcId>(sectionName.Substring(sectionName.IndexOfNth("_", 2) + 1), out procId))
                {
                    return true;
                }
            }
            catch
            {

            }
            return false;
        }

        public static string MakeSectionName(int idx, ProcId pid)
        {
            // idx is zero-based, but the number in the section name starts at 1.
            return String.Format("EditOper_{0}_{1}", idx + 1, pid.ToString());
        }

        // 'somAction' gets a Tp_... object as parameter which member variables can be acessed.
        // avoid generation of Tp_... objects for operation sections which makes no sense anyhow
        public static void EnumAllEditOperations(IniFile from, Action<ProcId, Tp_Base> someAction, bool sort = false)
        {
            if(from == null)
            {
                return;
            }

            var sections = from.GetSectionNames("EditOper_");

            if (sections != null)
            {
                if (sort)
                {
                    // The sort is on strings, so "EditOper_10_" comes before "EditOper_2_".
                    sections.Sort();
                }

                foreach (var section in sections)
                {
                    ProcId procId;
                    if (EditOperationsHelper.TryGetProcId(section, out procId))
                    {
                        switch (procId)
                        {
                            case ProcId.PageSplit:
                            case ProcId.AddTextAnnotation:
                            case ProcId.PageResize:
                                break;
                            case ProcId.AddBarcode:
                                var brcode = Tp_BarcodeWatermark.FromIni(from, section, "");
                                someAction(procId, brcode);
                                break;
                            case ProcId.AddTextWatermark:
                                var wm1 = Tp_TextWatermark.FromIni(from, section, "");
                                someAction(procId, wm1);
                                break;
                            case ProcId.AddImageWatermark:
                                var wm2 = Tp_ImageWatermark.FromIni(from, section, "");
                                someAction(procId, wm2);
                                break;
                            case ProcId.PageAutoRotate:
                                var autorot = Tp_AutoRotatePages.FromIni(from, section, "");
                                someAction(procId, autorot);
                                break;
                            case ProcId.PageRotate:
                                var rot = Tp_RotatePages.FromIni(from, section, "");
                                someAction(procId, rot);
                                break;
                        }
                    }
                }
            }
        }


        // calls someAction() for every Tp_... obj, e.g. every Watermark.
        // 'readSeqNo' runs from 0 to n-1 during enum in the order of "EditOper_1_..", "EditOper_2_...", ... 
        public static void EnumAllEditOperations(IniFile from, Action<ProcId, string, int, Tp_Base> someAction, bool sort = false)
        {
            if (from == null)
            {
                return;
            }

            var sections = from.GetSectionNames("EditOper_");

            if (sections != null)
            {
                if (sort)
                {
                    sections.Sort();
                }
                int readSeqNo = 0;
                foreach (var section in sections)
                {
                    ProcId procId;
                    if (EditOperationsHelper.TryGetProcId(section, out procId))
                    {
                        switch (procId)
                        {
                            case ProcId.PageSplit:
                            case ProcId.AddTextAnnotation:
                            case ProcId.PageResize:
                                break;
                            case ProcId.AddBarcode:
                                var brcode = Tp_BarcodeWatermark.FromIni(from, section, "");
                                someAction(procId, section, readSeqNo, brcode);
                                break;
                            case ProcId.AddTextWatermark:
                                var wm1 = Tp_TextWatermark.FromIni(from, section, "");
                                someAction(procId, section, readSeqNo, wm1);
                                break;
                            case ProcId.AddImageWatermark:
                                var wm2 = Tp_ImageWatermark.FromIni(from, section, "");
                                someAction(procId,section, readSeqNo, wm2);
                                break;
                            case ProcId.PageAutoRotate:
                                var autorot = Tp_AutoRotatePages.FromIni(from, section, "");
                                someAction(procId, section, readSeqNo, autorot);
                                break;
                            case ProcId.PageRotate:
                                var rot = Tp_RotatePages.FromIni(from, section, "");
                                someAction(procId, section, readSeqNo, rot);
                                break;
                        }
                    }

                    // Incremented for every section, including skipped or unparsable ones, so it
                    // is the position in the section list, not a count of callbacks.
                    readSeqNo++;
                }
            }
        }

    }
}
