/*
 * Identifies applications and internal handlers by implicit values counted from 0, as the trailing
 * comments show. Two marker members split the list: app_ExternalAppNumbers follows the external
 * applications, and app_Numbers follows everything else.
 */
namespace Const
{
    public enum EAppType
    {
        appWord,           //0
        appExcell,         //1
        appVisio,          //2
        appOutlook,        //3
        appPPT,            //4
        appPublisher,      //5
        appIE,             //6
        appWordPad,        //7
        appNotepad,        //8
        appACad,           //9
        appAcrobatReader,  //10
        appAcrobat,        //11
        appAutodeskInventor,   //12
        appAutodeskInventorView,   //13
        appCorelDRAW,       //14
        appDesignReview,    //15
        appEDrawings,       //16
        appNuancePDF,       //17
        appOneNote,       //18
        appMsProject,       //19
        appOO,       //20
        appPsWrapper,      //21
        appSSViewer,       //22
        appMCAD,           //23
        appMCADPrime,      //24
        appSolidEdge,      //25
        /// <summary>
        /// Its value, 26, equals the number of members above it. Inserting a member anywhere above
        /// shifts this value and every later one.
        /// </summary>
        app_ExternalAppNumbers,   //26

        appInternal,       //27
        appHtml2Prn,       //28
        appHtml2Pdf2Prn,   //29

        appInternalMail,   //30
        appInternalAbc,    //31
        appInternalArc,    //32
        appInternalDirectPrint, //33

        /// <summary>
        /// Its value, 34, equals the count of all members above it, including the
        /// app_ExternalAppNumbers marker.
        /// </summary>
        app_Numbers,      //34
       
        /// <summary>
        /// Set explicitly, so it stays outside the 0-based range whatever is added above.
        /// </summary>
        appUnknown = -1,
    };
}
