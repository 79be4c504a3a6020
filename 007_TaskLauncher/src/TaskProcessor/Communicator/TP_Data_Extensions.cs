using System;
using TaskProcessor.Communicator;

namespace TaskProcessor.Communicator {
    public static class Tp_Data_Extensions {

        /// <summary> Sets the fields of the CaldaZa type from a this object.</summary> 
        public static void To_CPrintTextWatermark(this Tp_PrintTextWatermark from, 
            CaldaZa.ITaskProc.CPrintTextWatermark to) {

            // Adding 0.5 and then casting truncates, so a positive size rounds half up: 10.5
            // becomes 11 and 10.4 becomes 10.
            to.nFontSize = (int) (from.font.size + 0.5m);
            to.sFontName = from.font.family;
            // Colours are converted to System.Drawing colours before the brushes are set.
            to.SetFontBrush(Utils.Func.ToSystemDrawingColor(from.font.color));
            to.SetBackgroundBrush(Utils.Func.ToSystemDrawingColor(from.backgroundColor));
            to.nRotAngle = from.rotationAngle;
            to.nHorPosition = from.horPos;
            to.nVertPosition = from.verPos;
            to.nHorOffset = from.horOffset;
            to.nVerOffset = from.verOffset;
            to.sTemplate = from.template;
            to.bIgnoreHardMarginsOnPage = from.ignoreHardMarginsOnPage;
        }
    }
}
