/*
 * Centroid display choice between raw values and values relative to the first measurement.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum CentroidDisplayMode
    {
        eRAW = 0,
        eRELATIVE_TO_FIRST_MEASUREMENT =1
    }
}
