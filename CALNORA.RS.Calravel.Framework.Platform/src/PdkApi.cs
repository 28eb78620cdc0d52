namespace CALNORA.RS.Calravel.Framework.Platform.PdkApi
{
    using System;
    using UnitId;

    /// <summary>
    /// The device platform's unit ID.
    /// </summary>
    public static class Platform
    {
        /// <summary>The unit ID, at most 8 bytes</summary>
        public static byte[] GetUnitId()
        {
            return DeviceUnitId.Get();
        }

        /// <summary>The unit ID as hex digits</summary>
        public static string GetUnitIdStr()
        {
            return BitConverter.ToString(GetUnitId()).Replace("-", string.Empty);
        }
    }
}
