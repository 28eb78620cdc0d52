/*
 * Switch state; eON is zero, so an unset value reads as on.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum SwitchState
    {
        eON,
        eOFF
    }
}
