using System.Collections.Generic;

using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
	/// <summary>
	/// Represents a laser brightness table for a specific alignment head variant. A brightness table is used to determine how much laser light
	/// power emitter should be emitting. Higher distances require greater light power.
	/// </summary>
	public class LaserBrightnessTable
	{
		private HeadVariant m_eHeadVariant;

		private List<TableEntry> m_astcTable = new List<TableEntry>();

		public LaserBrightnessTable()
		{
		}

		public LaserBrightnessTable(HeadVariant eHeadVariant)
			: this()
		{
			HeadVariant = eHeadVariant;
		}

		/// <summary>
		/// Determines what the laser brightness should be for a specific distance. Note that
		/// the distance should be in the base unit meter.
		/// </summary>
		public void Add(double fDistance, int nLaserBrightness)
		{
			if (fDistance <= 0 || nLaserBrightness < AlignmentHead.MinLaserBrightness || nLaserBrightness > AlignmentHead.MaxLaserBrightness)
			{
				Log.Instance().Err("{0}: Invalid table entry - distance={1}m, brightness={2}", GetType(), fDistance, nLaserBrightness);
				return;
			}

			Log.Instance().Info("{0}: distance={1}m, brightness={2}", GetType(), fDistance, nLaserBrightness);

			TableEntry tsTableEntry = new TableEntry(fDistance, nLaserBrightness);

			if (IsEmpty)
			{
				m_astcTable.Add(tsTableEntry);
				return;
			}

			for (int nIndex = 0; nIndex < m_astcTable.Count; ++nIndex)
			{
				if (tsTableEntry.Distance < m_astcTable[nIndex].Distance)
				{
					// New item goes before existing item
					m_astcTable.Insert(nIndex, tsTableEntry);
					return;
				}
				else if (tsTableEntry.Distance == m_astcTable[nIndex].Distance)
				{
					Log.Instance().Warn("{0}: Duplicate table entry - distance={1}m, brightness={2}", GetType(), fDistance, nLaserBrightness);
					m_astcTable[nIndex] = tsTableEntry;
					return;
				}
				else if (nIndex == m_astcTable.Count - 1)
				{
					m_astcTable.Add(tsTableEntry);
					return;
				}
			}
		}

		public int GetLaserBrightness(double fDistance)
		{
			// Default to highest brightness
			int nLaserBrightness = AlignmentHead.MaxLaserBrightness;

			if (IsEmpty)
			{
				Log.Instance().Err("{0}:GetLaserBrightness() - No table defined!", GetType());
			}
			else
			{
				for (int nIndex = 0; nIndex < m_astcTable.Count; ++nIndex)
				{
					if (fDistance == m_astcTable[nIndex].Distance)
					{
						nLaserBrightness = m_astcTable[nIndex].LaserBrightness;
						break;
					}
					else if (fDistance < m_astcTable[nIndex].Distance)
					{
						if (nIndex == 0)
						{
							nLaserBrightness = m_astcTable[nIndex].LaserBrightness;
							break;
						}
						else
						{
							double fLower = m_astcTable[nIndex - 1].Distance;
							double fUpper = m_astcTable[nIndex].Distance;
							double fLowerBrightness = m_astcTable[nIndex - 1].LaserBrightness;
							double fUpperBrightness = m_astcTable[nIndex].LaserBrightness;
							nLaserBrightness = (int)(fLowerBrightness + (fDistance - fLower) / (fUpper - fLower) * (fUpperBrightness - fLowerBrightness));
							break;
						}
					}
				}
			}

			Log.Instance().Info("{0}:GetLaserBrightness() - distance={1}m, brightness={2}", GetType(), UnitsManager.Instance().FromBase(fDistance, UnitsManager.Unit.In), nLaserBrightness);

			return nLaserBrightness;
		}

		public bool IsEmpty { get { return m_astcTable.Count == 0; } }

		public HeadVariant HeadVariant
		{
			get { return m_eHeadVariant; }
			private set { m_eHeadVariant = value; }
		}

		/// <summary>
		/// Represents an entry in the laser brightness table where distance is in base meter unit
		/// </summary>
		private struct TableEntry
		{
			private double m_fDistance;

			private int m_nLaserBrightness;

			/// <summary>
			/// Constructor
			/// </summary>
			public TableEntry(double fDistance, int nLaserBrightness)
			{
				m_fDistance = UnitsManager.Instance().ToBase(fDistance, UnitsManager.Unit.In);
				m_nLaserBrightness = nLaserBrightness;
			}

			/// <summary>
			/// Get the distance in meter units
			/// </summary>
			public double Distance { get { return m_fDistance; } }

			/// <summary>
			/// Get the laser brightness.
			/// </summary>
			public int LaserBrightness { get { return m_nLaserBrightness; } }
		}
	}
}
