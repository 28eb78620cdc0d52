/*
 * Maps a raw battery percentage, or one of two negative sentinel codes, to a coarse State bucket
 * using fixed inclusive upper thresholds.
 */
using System;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    public static class BatteryDefines
    {
        public const int k_nLevelUnknown = -1;
        public const int k_nLevelCharging = -2;
        public const int k_nLevelCritical = 10;
        public const int k_nLevelLow = 25;
        public const int k_nLevelGood = 90;

        public enum State
        {
            eUNKNOWN,
            eCHARGING,
            eCRITICAL,
            eLOW,
            eGOOD,
            eFULL
        }

        /// <summary>
        /// Checks run in order: the charging code -2 wins first, then anything else negative or
        /// above 100 is unknown. After that the thresholds are inclusive, so 10 gives eCRITICAL, 11
        /// gives eLOW, 90 gives eGOOD, and 91 to 100 give eFULL.
        /// </summary>
        public static State Convert(int nBatteryLevel)
        {
           State eState;
            // Process battery level
            if (nBatteryLevel == k_nLevelCharging)
            {
                eState = State.eCHARGING;
            }
            else if ((nBatteryLevel == k_nLevelUnknown) || (nBatteryLevel < 0) || (nBatteryLevel > 100))
            {
                eState = State.eUNKNOWN;
            }
            else if (nBatteryLevel <= k_nLevelCritical)
            {
                eState = State.eCRITICAL;
            }
            else if (nBatteryLevel <= k_nLevelLow)
            {
                eState = State.eLOW;
            }
            else if (nBatteryLevel <= k_nLevelGood)
            {
                eState = State.eGOOD;
            }
            else
            {
                eState = State.eFULL;
            }

            return eState;
        }
    }
}
