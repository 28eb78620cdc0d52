/*
 * Head type; the default value zero is head A, not unknown.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum HeadType
    {
        eHEAD_A,
        eHEAD_B,
        eHEAD_UNKNOWN
    }
}
