namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum AcqState
    {
        eNONE,
        eINIT,
        eIDLE,
        eSWITCH_LASERS,
        eAUTORANGING,
        eACQUIRING,
        eERROR
    }
}
