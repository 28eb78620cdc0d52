/*
 * Result codes for alignment operations; eSUCCESS is zero, so an unset value reads as success.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
	public enum OpCodes
    {
	    eSUCCESS,
        eNO_HEAD,
	    eTIMEOUT,
	    eINTERNAL_ERROR,
        eCOMMS_ERROR,
        eSENSOR_SATURATED,
        eLASER_TOO_DIM,
        eNOT_SUPPORTED,
        eINVALID_CALIBRATION
    };
}
