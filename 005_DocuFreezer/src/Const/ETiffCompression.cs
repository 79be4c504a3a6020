/*
 * Values are the numeric codes of the TIFF Compression tag, so each member carries the code for
 * that field rather than a position. The codes are not contiguous, so members cannot be walked by
 * range or used as array indexes.
 */
namespace Const
{
    public enum ETiffCompression
    {
        cmprsNone = 1,
        cmprsFAX_MH = 2,
        cmprsFAX_T4 = 3,
        cmprsFAX_T6 = 4,
        cmprsLZW = 5,
        cmprsOJPEG = 6,
        cmprsJPEG = 7,
        /// <summary>
        /// Both 8 here and 32946 below are Deflate codes in the TIFF registry.
        /// </summary>
        cmprsAdobeFlate = 8,
        cmprsJBIG_FX_BW = 9,
        cmprsJBIG_FX_CLR = 10,
        cmprsABIC = 32010,
        cmprsNeXT = 32766,
        cmprsFAX_MH_WA = 32771,
        cmprsPackbits = 32773,
        cmprsThunderScan = 32809,
        cmprsKodakRADC = 32867,
        cmprsIT8CTPAD = 32895,
        cmprsIT8LW = 32896,
        cmprsIT8MP = 32897,
        cmprsIT8BL = 32898,
        cmprsPixarFilm = 32908,
        cmprsPixarLog = 32909,
        cmprsFlate = 32946,
        cmprsDCS = 32947,
        cmprsJBIG = 34661,
        cmprsSGILog = 34676,
        cmprsSGILog24 = 34677,
        cmprsJP2000 = 34712,
        cmprsJBIG2 = 34715,
        /// <summary>
        /// Declared after cmprsJBIG2, though its value of 34713 is lower; declaration order is not
        /// numeric order.
        /// </summary>
        cmprsNikonCCD = 34713,
        cmprsMODI_BLC = 34718,
        cmprsMODI_VECTOR = 34719,
        cmprsMODI_PTC = 34720,
        cmprsKodakCCD = 65000,
        /// <summary>
        /// 65535 is the largest value a 16-bit tag field holds.
        /// </summary>
        cmprsPentaxCCD = 65535,
    };
}
