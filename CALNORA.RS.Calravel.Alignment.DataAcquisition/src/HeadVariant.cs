/*
 * Head variant; unknown is zero, so an unset field reads as unknown.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum HeadVariant
    {
        eUNKNOWN = 0,
        eHEAD_v1 = 1,
        eHEAD_v2 = 2
    }
}
