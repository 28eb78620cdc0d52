/*
 * Head battery type; implicit values start at zero with alkaline.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum HeadBatteryType
    {
        eALKALINE,
        eNIMH
    }
}
