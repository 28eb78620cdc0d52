/*
 * Holds a process-wide list of head-pair inclinometer calibration objects reached through a
 * singleton accessor. Construction seeds one object at index 0, which serves as the default.
 * Indexed lookup returns null and logs an error when out of range.
 */
using System.Collections.Generic;

using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
	public sealed class InclinometerCalibMgr
	{

		private List<HeadPairInclinometerCalib> m_aclsCalibData = new List<HeadPairInclinometerCalib>();

		/// <summary>
		/// Private constructor.
		/// </summary>
		private InclinometerCalibMgr()
		{
			// Seeds index 0, which the parameterless GetCalibData reads.
			CreateCalibData();
		}

		[System.Diagnostics.DebuggerHidden]
		public static InclinometerCalibMgr Instance() { return Singleton<InclinometerCalibMgr>.Instance(); }

		public HeadPairInclinometerCalib CreateCalibData()
		{
			HeadPairInclinometerCalib clsCalibData = new HeadPairInclinometerCalib();

			m_aclsCalibData.Add(clsCalibData);

			return clsCalibData;
		}

		public HeadPairInclinometerCalib GetCalibData(int nIndex)
		{
			HeadPairInclinometerCalib clsCalibData;

			// With one entry, index 1 fails this check and yields null.
			if ((nIndex >= 0) && (m_aclsCalibData.Count > nIndex))
				clsCalibData = m_aclsCalibData[nIndex];
			else
			{
				clsCalibData = null;
				Log.Instance().Err("{0}: No calibration object at index {1}", this.GetType(), nIndex);
			}
			return clsCalibData;
		}

		public HeadPairInclinometerCalib GetCalibData()
		{
			HeadPairInclinometerCalib clsCalibData = GetCalibData(0);

			if (clsCalibData == null)
			{
				Log.Instance().Warn("{0}: No default calibration object created at construction", this.GetType());

				// Appends a new object, which lands at index 0 only if the list was empty.
				clsCalibData = CreateCalibData();
			}

			return clsCalibData;
		}
	}
}
