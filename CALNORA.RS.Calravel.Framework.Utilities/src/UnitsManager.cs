/*
 * Keeps three fixed tables: each unit's scale, label and decimals, the base unit of each
 * measurement type, and the unit each type is displayed in. Every conversion passes through the
 * base value. Multiplying by a unit's scale gives base units, and dividing by it leaves them, so
 * Convert chains the two steps. The constructor is private, and callers reach the single instance
 * through Instance(), which returns the one held by Singleton<UnitsManager>.
 */
using System.Collections.Generic;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    /// <summary>
    /// Converts measurements between their units and the base units values are kept in
    /// (metres, radians, degrees Celsius, seconds), and gives the units they are displayed in.
    /// </summary>
    public sealed class UnitsManager
    {
        public enum MeasType
        {
            eDISTANCE,
            eANGLE,
            eTEMPERATURE,
            eTIME,
            eGRADIENT
        }

        public enum MeasCategory
        {
            eGENERAL
        }

        public enum Unit
        {
            eMETERS,
            eMM,
            In,
            eRADIAN,
            eDEGREES,
            eDEGREES_C,
            eSECONDS,
            /// <summary>Gradient in units per hundred units of length</summary>
            eONEOVERONEHUNDRENTHSDEGREE
        }

        [System.Diagnostics.DebuggerHidden]
        public static UnitsManager Instance()
        {
            return Singleton<UnitsManager>.Instance();
        }

        /// <summary>
        /// Converts a value in the given unit to its base unit
        /// </summary>
        public double ToBase(double fValue, Unit eUnit)
        {
            // Multiplies by the unit's scale, so 30 eDEGREES gives 30 × π/180 ≈ 0.5236 rad. A Unit
            // value with no entry in m_mapUnits throws KeyNotFoundException.
            return fValue * m_mapUnits[eUnit].Scale;
        }

        /// <summary>
        /// Converts a value in base units to the given unit
        /// </summary>
        public double FromBase(double fValue, Unit eUnit)
        {
            // Divides by the scale, so 0.0125 m asked for in eMM gives 0.0125 / 0.001 = 12.5.
            return fValue / m_mapUnits[eUnit].Scale;
        }

        public double Convert(double fValue, Unit eFrom, Unit eTo)
        {
            // 1 In becomes 0.0254 m in base units and then about 25.4 mm. Floating-point rounding
            // may leave a tiny remainder.
            return FromBase(ToBase(fValue, eFrom), eTo);
        }

        public Unit GetBaseUnit(MeasType eMeasType)
        {
            return m_mapBaseUnits[eMeasType];
        }

        public Unit GetDisplayUnit(MeasType eMeasType)
        {
            return GetDisplayUnit(eMeasType, MeasCategory.eGENERAL);
        }

        public Unit GetDisplayUnit(MeasType eMeasType, MeasCategory eCategory)
        {
            return m_mapDisplayUnits[eMeasType];
        }

        /// <summary>
        /// Gets the number of decimals the unit is displayed with
        /// </summary>
        public void GetDisplayPrecision(Unit eUnit, ref int rnPrecision)
        {
            // Overwrites whatever rnPrecision held with the unit's table entry, so eMM yields 2
            // and eMETERS 4.
            rnPrecision = m_mapUnits[eUnit].Precision;
        }

        public string GetDisplayString(Unit eUnit)
        {
            return m_mapUnits[eUnit].DisplayString;
        }

        public double ConvertBaseToDisplay(double fValue, MeasType eMeasType)
        {
            // eDISTANCE displays in eMM, so a base distance of 0.0125 m comes back as 12.5. eANGLE
            // displays in eDEGREES, so π/2 rad comes back as about 90.
            return FromBase(fValue, GetDisplayUnit(eMeasType));
        }

        private UnitsManager()
        {
        }

        /// <summary>
        /// Immutable table entry. A value in this unit times Scale is the value in its base unit.
        /// </summary>
        private class UnitInfo
        {
            public UnitInfo(double fScale, string strDisplay, int nPrecision)
            {
                Scale = fScale;
                DisplayString = strDisplay;
                Precision = nPrecision;
            }

            public double Scale { get; private set; }
            public string DisplayString { get; private set; }
            public int Precision { get; private set; }
        }

        /// <summary>
        /// Holds one entry for each Unit member. A scale of 1.0 marks a unit that is its own base,
        /// such as eDEGREES_C, eSECONDS and eONEOVERONEHUNDRENTHSDEGREE.
        /// </summary>
        private readonly Dictionary<Unit, UnitInfo> m_mapUnits = new Dictionary<Unit, UnitInfo>
        {
            { Unit.eMETERS, new UnitInfo(1.0, "m", 4) },
            { Unit.eMM, new UnitInfo(0.001, "mm", 2) },
            { Unit.In, new UnitInfo(0.0254, "in", 3) },
            { Unit.eRADIAN, new UnitInfo(1.0, "rad", 4) },
            { Unit.eDEGREES, new UnitInfo(System.Math.PI / 180.0, "°", 1) },
            { Unit.eDEGREES_C, new UnitInfo(1.0, "°C", 1) },
            { Unit.eSECONDS, new UnitInfo(1.0, "s", 1) },
            { Unit.eONEOVERONEHUNDRENTHSDEGREE, new UnitInfo(1.0, "/100", 2) },
        };

        private readonly Dictionary<MeasType, Unit> m_mapBaseUnits = new Dictionary<MeasType, Unit>
        {
            { MeasType.eDISTANCE, Unit.eMETERS },
            { MeasType.eANGLE, Unit.eRADIAN },
            { MeasType.eTEMPERATURE, Unit.eDEGREES_C },
            { MeasType.eTIME, Unit.eSECONDS },
            { MeasType.eGRADIENT, Unit.eONEOVERONEHUNDRENTHSDEGREE },
        };

        /// <summary>
        /// Only distance and angle display in a unit other than their base; the other three types
        /// show their base values unchanged.
        /// </summary>
        private readonly Dictionary<MeasType, Unit> m_mapDisplayUnits = new Dictionary<MeasType, Unit>
        {
            { MeasType.eDISTANCE, Unit.eMM },
            { MeasType.eANGLE, Unit.eDEGREES },
            { MeasType.eTEMPERATURE, Unit.eDEGREES_C },
            { MeasType.eTIME, Unit.eSECONDS },
            { MeasType.eGRADIENT, Unit.eONEOVERONEHUNDRENTHSDEGREE },
        };
    }
}
