/*
 * Lists recognised document formats with implicit values from 0 (dtDoc) upward, and dtUnknown
 * fixed at -1. Unlike EAppType, it has no count member.
 */
namespace Const
{
    public enum EDocumentType
    {
        dtDoc,       //0
        dtXls,
        dtPpt,
        dtPub,
        dtVsd,

        /// <summary>
        /// Blank lines only group members visually; counting on, dtMsg is 5.
        /// </summary>
        dtMsg,
        dtEml,
        dtOne,
        dtMpp,

        /// <summary>
        /// The group above has four members, so dtWps is 9, not 10.
        /// </summary>
        dtWps,
        dtDocX,
        dtXlsX,
        dtPptX,
        dtVsdX,

        dtOdt,
        dtOds,
        dtOdp,
        dtOdg,
        dtOdf,

        dtXps,
        /// <summary>
        /// Counting through the groups, dtPdf is 20.
        /// </summary>
        dtPdf,
        dtHtm,
        dtMht,
        dtRtf,

        /// <summary>
        /// This group has three members: dtWpc is 24, dtTxt 25 and dtCsv 26.
        /// </summary>
        dtWpc,
        dtTxt,
        dtCsv,

        dtDwg,       
        dtDxf,
        dtEprt,
        dtEprtx,
        dtEasm,

        dtEasmx,
        dtEdrw, 
        dtEdrwx,
        dtSldprt,
        dtSldasm,

        dtSlddrw,
        dtPrtdot,
        dtAsmdot,
        dtDrwdot,
        dt3dxml,

        dtStl,
        dtCals,
        dtPrt,
        dtXpr,
        dtAsm,

        dtXas,
        dtIdw,  
        dtIpt,
        dtIam,
        dtIpn,

        dtSvg,
        dtSvgz,
        dtJpg,
        dtTif,
        dtPng,

        dtGif,
        dtBmp,
        dtDcx,
        dtPcx,
        dtTga,

        dtPsd,
        dtJ2k,
        dtJbig,
        dtJbig2,
        dtWmf,

        dtSnp,
        dtXml,
        dtPs,
        dtCgm,
        dtDwf,

        dtDwfx,
        dtCdr,
        dtSwf,
        dtHpgl,
        dtZpl,

        dtEpl,
        dtZip,
        dtRar,
        dt7z,
        dtMcdx,

        dtXmcd,
        /// <summary>
        /// dtDft, at 83, is the highest value. Adding a member before any entry renumbers all later
        /// ones.
        /// </summary>
        dtDft,

        /// <summary>
        /// The negative explicit value keeps it out of the 0 to 83 range.
        /// </summary>
        dtUnknown = -1,
    };
}
