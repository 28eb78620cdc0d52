/*
 * Head designation role; the default value zero is stationary, not unassigned.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum HeadDesignation
    {
        eSTATIONARY,
        eMOVEABLE,
        eUNASSIGNED
    }
}
