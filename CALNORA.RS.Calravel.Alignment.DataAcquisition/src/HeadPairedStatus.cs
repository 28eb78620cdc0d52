namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public enum HeadPairedStatus
    {
        /// <summary>
        /// Head is present and is paired with the monitoring station
        /// </summary>
        ePAIRED_AND_PRESENT,
        /// <summary>
        /// Head is paired with this monitoring stations, but is not present
        /// </summary>
        ePAIRED_NOT_PRESENT,
        /// <summary>
        /// Monitoring station is paired with this head, however the head is set to the wrong designation
        /// </summary>
        ePAIRED_MISMATCHED_TYPE,
        /// <summary>
        /// Head is NOT paired with the monitoring station, but has been previously in the past
        /// (Head will show in ZigBee network without embedded ID)
        /// (May dissappear at any time)
        /// </summary>
        ePREVIOUSLY_PAIRED,
        /// <summary>
        /// Head was never paired with the monitoring station
        /// (Will not appear in the ZigBee network)
        /// </summary>
        eUNPAIRED,
        /// <summary>
        /// Monitoring station has detected an invalid head or an unpaired head is using
        /// this stations network ID.
        /// </summary>
        eSTOLEN,
        eUNKNOWN
    }
}
