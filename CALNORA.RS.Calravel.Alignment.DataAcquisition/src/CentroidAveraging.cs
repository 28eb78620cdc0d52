/*
 * Centroid averaging level, ordered low to high as values zero to two.
 */
namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum CentroidAveraging
    {
        eLOW=0,
        eSTANDARD=1,
        eHIGH=2
    }
}
