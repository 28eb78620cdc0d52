/*
 * Chip orientation choice, with inline as zero and eOFFSET45 as one.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum ChipOrientation
    {
        eINLINE = 0,
        eOFFSET45 = 1
    }
}
