namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum PAN
    {
        /// <summary>
        /// Pan is operating
        /// </summary>
        eOPERATING,
        /// <summary>
        /// Pan is not operating, paring mode
        /// </summary>
        ePAIRING
    }
}
