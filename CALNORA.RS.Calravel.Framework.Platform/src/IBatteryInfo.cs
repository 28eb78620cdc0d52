namespace CALNORA.RS.Calravel.Framework.Platform
{
    /// <summary>
    /// Interface contract for any class that wants to get satus on the battery
    /// </summary>
	public interface IBatteryInfo
    {
        /// <summary>
        /// Return a status code for a battery, as defined in BatteryDefines.State
        /// </summary>
        BatteryDefines.State GetBatteryState() ;
		/// <summary>
		/// Return the percentage charge of a battery
		/// </summary>
		int GetBatteryLevel();
    }
}
