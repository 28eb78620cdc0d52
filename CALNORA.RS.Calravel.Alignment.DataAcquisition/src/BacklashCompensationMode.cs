/*
 * Backlash compensation setting, with explicit values from zero (off) to two (full).
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum BacklashCompensationMode
    {
        eBACKLASH_COMP_OFF=0,
        eBACKLASH_COMP_PARTIAL=1,
        eBACKLASH_COMP_FULL=2,
    }
}
