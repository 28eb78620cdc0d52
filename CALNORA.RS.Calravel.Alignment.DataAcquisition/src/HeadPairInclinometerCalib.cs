/*
 * Holds a head pair's inclinometer calibration in one typed DataSet of header, head and angle-pair
 * rows, saved as XML under a name built from both heads' short addresses. The constructor gives
 * each head type except eHEAD_UNKNOWN one InclinometerCalib per chip orientation, each handed that
 * same DataSet, so Clear and file reads act on one store. InitFromFile reads the XML, lays out
 * padded angle lookup tables and temperature offsets, then calculates circles, clearing everything
 * if a step throws. AdjustAngle maps a measured angle to its nominal by searching a padded table
 * and fitting a quadratic through four neighbouring rows.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.Maths;
using OpenNETCF;
using System.Data;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{    
	#region Inclinometer Calibration Data

	public class HeadPairInclinometerCalib
	{
		#region Constants

		/// <summary>
		/// Stamped into the header row on every save.
		/// </summary>
		private const int k_nFileVerMajor   = 1;
		private const int k_nFileVerMinor   = 0;

		/// <summary>
		/// The only chip whose readings GetCalibratedAngle uses, although IsCalibrationValid checks
		/// every orientation.
		/// </summary>
		private const ChipOrientation
			k_eChip = ChipOrientation.eINLINE;

		/// <summary>
		/// Tolerance in degrees under which two angles count as equal, both for an exact table hit
		/// in AdjustAngle and for the duplicated last row in LayoutCalibData.
		/// </summary>
		private const double
			k_fAngleErr = 1e-6;

		private const double
			k_fOneRotation = 360;

		/// <summary>
		/// Rows copied past each end of the sorted angle table so searches near the ends find
		/// neighbours across the wrap; LayoutCalibData needs at least this many angle rows. With 72
		/// rows 5 degrees apart, 20 rows cover 100 degrees on each side.
		/// </summary>
		private const int
			k_nNumWraparoundRows = 20;

		#endregion

		#region Properties

		public static ChipOrientation Chip
		{
			get
			{
				return k_eChip;
			}
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Fills the head-by-chip map for every HeadType except eHEAD_UNKNOWN and every
		/// ChipOrientation.
		/// </summary>
		public HeadPairInclinometerCalib()
		{
			foreach (HeadType eHead in Enum2.GetValues(typeof(HeadType)))
			{
				if (eHead != HeadType.eHEAD_UNKNOWN)
				{
					Dictionary<ChipOrientation, InclinometerCalib> mapChipCalibration =
						new Dictionary<ChipOrientation, InclinometerCalib>();

					foreach (ChipOrientation eChip in Enum2.GetValues(typeof(ChipOrientation)))
					{
						mapChipCalibration.Add(eChip, new InclinometerCalib(eChip, eHead, m_clsCalibData));
					}

					m_clsHeadCalibration.Add(eHead, mapChipCalibration);
				}
			}
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Clears the DataSet and per-chip objects first, then returns false if the file is
		/// missing, or clears again and returns false if any layout or circle step throws.
		/// </summary>
		public bool InitFromFile(string strPath, int nShortAddrA, int nShortAddrB)
		{
			bool bRet = false;

			string strCalibrationFile = GetCalibFilename(strPath, nShortAddrA, nShortAddrB);

			Log.Instance().Info("{0}: Parsing inclinometer calibration file {1}", GetType(), strCalibrationFile);

			Clear();

			try
			{
				if (File.Exists(strCalibrationFile))
				{
					m_clsCalibData.ReadXml(strCalibrationFile);

					// The layout steps read the rows just loaded, so they must come after ReadXml
					// and before CalculateCircles.
					LayoutCalibData();

					LayoutTempOffsetData();

					if (!CalculateCircles())
					{
						throw new ApplicationException("Failed to calculate circles");
					}

					bRet = true;
				}
				else
				{
					bRet = false;
				}
			}
			catch (Exception ex)
			{
				Log.Instance().Err(ex, "{0}: Error parsing inclinometer calibration file {1}", GetType(), strCalibrationFile);

				Clear();

				bRet = false;
			}

			return bRet;
		}

		public bool SaveToFile(string strCalibPathnm)
		{
			bool bRet = false;

			try
			{
				// Saving needs head rows for A and B with address and date set, plus all positions
				// for every chip; otherwise it logs and returns false rather than throwing.
				if (!ValidateHeadRow(HeadType.eHEAD_A) || !ValidateHeadRow(HeadType.eHEAD_B) || !HasAllPositions())
				{
					throw new ApplicationException("Can't save file as required data not set");
				}

				// The name uses the hex strings stored in the head rows, the same form
				// IsCalibrationValid later parses.
				string strInclinometerCalibrationFile = GetCalibFilename(strCalibPathnm, GetShortAddr(HeadType.eHEAD_A), GetShortAddr(HeadType.eHEAD_B));

				Log.Instance().Info("{0}: Saving inclinometer calibration data to file {1}", GetType(), strInclinometerCalibrationFile);

				InclinometerCalibData.HeaderRow stcCalibHeader = CalibFileHeader;
				stcCalibHeader.FileVerMajor = k_nFileVerMajor;
				stcCalibHeader.FileVerMinor = k_nFileVerMinor;

				// Marks all rows unchanged so the DataSet in memory matches what is written.
				m_clsCalibData.AcceptChanges();

				// Finally Write dataset to xml file
				m_clsCalibData.WriteXml(strInclinometerCalibrationFile);

				bRet = true;
			}
			catch (Exception ex)
			{
				Log.Instance().Err(ex, "{0}: Error saving inclinometer calibration file", GetType());

				bRet = false;
			}

			return bRet;
		}

		public void Clear()
		{
			m_clsCalibData.Clear();

			foreach (Dictionary<ChipOrientation, InclinometerCalib> mapCalibration in m_clsHeadCalibration.Values)
			{
				foreach (InclinometerCalib clsCalib in mapCalibration.Values)
				{
					clsCalib.Clear();
				}
			}
		}

		/// <summary>
		/// Determines if the Head calibration is valid based on headtype, shortaddress, and calibrationdate.
		/// </summary>
		public bool IsCalibrationValid(HeadType eHead, int nShortAddr, DateTime clsHeadCalibDate)
		{
			// Only the newest head row of this type, by CalibDate, is checked: type, address and
			// date must be set, the hex address must equal nShortAddr, and dates compare by day
			// only. Every chip must then have all positions, and the angle-pair table must have at
			// least 72 rows, one per 5 degrees.
			var bValid = false;
			var messages = new System.Text.StringBuilder();

			DataRow[] rows =
					m_clsCalibData.Head.Select(
					string.Format("{0}='{1}'", m_clsCalibData.Head.TypeColumn.ColumnName, eHead),
					string.Format("{0} {1}", m_clsCalibData.Head.CalibDateColumn.ColumnName, "DESC")
				);

			if (rows.Length == 0)
			{
				messages.AppendFormat("No Head Record for {0} was found\r\n", eHead);
				// bValid = false; (by default)
			}
			else
			{
				var clsHead = (InclinometerCalibData.HeadRow)rows[0];

				if (clsHead.IsTypeNull())
				{
					messages.AppendLine("Head Type Is DbNull"); // bValid = false; (by default)
				}
				else if (clsHead.IsShortAddressNull())
				{
					messages.AppendLine("Short Address Is DbNull"); // bValid = false; (by default)
				}
				else if (clsHead.IsCalibDateNull())
				{
					messages.AppendLine("Calibration Date Is DbNull"); // bValid = false; (by default)
				}
				else if (Convert.ToInt32(clsHead.ShortAddress, 16) != nShortAddr)
				{
					messages.AppendFormat("Short Address in file ({0}) does not match expected ({1:X4})\r\n", clsHead.ShortAddress, nShortAddr);
					// bValid = false; (by default)
				}
				else if (clsHead.CalibDate.Date.CompareTo(clsHeadCalibDate.Date) != 0)
				{
					messages.AppendFormat("Calibration Date in file ({0:O})UTC does not match expected ({1:O})UTC\r\n", clsHead.CalibDate.Date, clsHeadCalibDate.Date);
					// bValid = false; (by default)
				}
				else
				{
					bValid = true;
				}
			}

			if (!bValid)
			{
				Log.Instance().Err("Invalid Head Calibration: \r\n{0}.IsCalibrationValid(eHead={1}, nShortAddrr={2:X4}, clsHeadCalibDate={3:O})\r\n{4}", this.GetType().Name, eHead, nShortAddr, clsHeadCalibDate, messages);
				return bValid;
			}

			foreach (ChipOrientation eOrientation in Enum2.GetValues(typeof(ChipOrientation)))
			{
				var clsChipCalib = GetCalib(eHead, eOrientation);

				if (clsChipCalib == null)
				{
					Log.Instance().Err("{0}: No calib object for {1}({2})({3})", GetType(), eHead, eOrientation, nShortAddr.ToString("X"));
					bValid = false;
				}
				else
				{
					bValid = clsChipCalib.HasAllPositions();

					if (!bValid)
					{
						Log.Instance().Err("{0}: Invalid calibration positions for {1}({2})({3})", GetType(), eHead, eOrientation, nShortAddr.ToString("X"));
					}
					else
					{
						// The angle-pair table is shared by both heads and all chips, so this
						// count is the same on each pass.
						bValid = m_clsCalibData.AnglePair.Rows.Count >= 72;

						if (!bValid)
						{
							Log.Instance().Err("{0}: Invalid angle pairs for {1}({2})", GetType(), eHead, nShortAddr.ToString("X"));
						}
					}
				}

				if (!bValid)
				{
					break;
				}
			}

			return bValid;
		}

		public bool HasAllPositions()
		{
			// Stops at the first chip without all positions; null entries are skipped, and with no
			// non-null entry the result stays false.
			bool bHasAllPositions = false;

			foreach (var mapChipCalibration in m_clsHeadCalibration.Values)
			{
				foreach (InclinometerCalib clsInclinometerCalib in mapChipCalibration.Values)
				{
					if (clsInclinometerCalib != null)
					{
						bHasAllPositions = clsInclinometerCalib.HasAllPositions();

						if (!bHasAllPositions)
						{
							break;
						}
					}
				}

				if (!bHasAllPositions)
				{
					break;
				}
			}

			return bHasAllPositions;
		}

		public void SetCalibrationTemp(double fCalibTemp)
		{
			// Writes into the single header row, which CalibFileHeader creates if absent.
			CalibFileHeader.CalibTemp = fCalibTemp;
		}

		public void SetPosition(HeadType eHead, ChipOrientation eOrientation, InclinometerCalib.Position ePosition, InclinometerADCReadings stcReadings)
		{
			InclinometerCalib clsCalib = GetCalib(eHead, eOrientation);

			if (clsCalib != null)
			{
				clsCalib.SetPosition(ePosition, stcReadings);
			}
			else
			{
				Log.Instance().Err("{0}: No inclinometer calibration object for {1}", GetType(), eHead);
			}
		}

		public void SetHeadInfo(HeadType eHead, int nShortAddr, DateTime stcCalibDate)
		{
			// Updates the first row of this head type or adds one, so repeated calls keep one row
			// per head.
			InclinometerCalibData.HeadRow clsHeadRow = null;

			foreach (InclinometerCalibData.HeadRow clsHead in m_clsCalibData.Head)
			{
				if (!clsHead.IsTypeNull() && clsHead.Type == eHead.ToString())
				{
					clsHeadRow = clsHead;
					break;
				}
			}

			if (clsHeadRow == null)
			{
				clsHeadRow = m_clsCalibData.Head.NewHeadRow();

				m_clsCalibData.Head.AddHeadRow(clsHeadRow);
			}

			clsHeadRow.Type = eHead.ToString();
			// At least four hex digits are stored, so 26 becomes "001A".
			clsHeadRow.ShortAddress = string.Format("{0:X4}", nShortAddr);
			clsHeadRow.CalibDate = stcCalibDate;

			Log.Instance().Info("{0}: {1} addr={2}, calib date={3}", GetType(), eHead, clsHeadRow.ShortAddress, stcCalibDate);
		}

		public void SetAnglePair(double fAngle, double fAngleA, double fAngleB)
		{
			// Always appends a new row, so two calls with the same fAngle leave two rows; the row
			// is filled after it is added to the table.
			InclinometerCalibData.AnglePairRow clsAnglePairRow = m_clsCalibData.AnglePair.NewAnglePairRow();

			m_clsCalibData.AnglePair.AddAnglePairRow(clsAnglePairRow);

			clsAnglePairRow.Angle = fAngle;
			clsAnglePairRow.A = fAngleA;
			clsAnglePairRow.B = fAngleB;

			Log.Instance().Info("{0}: angle pair at {1} - A={2}, B={3}", GetType(), fAngle, fAngleA, fAngleB);
		}

		public InclinometerCalib GetCalib(HeadType eHead, ChipOrientation eOrientation)
		{
			// Null for a head or chip absent from the map, such as eHEAD_UNKNOWN.
			InclinometerCalib clsInclinometerCalib = null;

			Dictionary<ChipOrientation, InclinometerCalib> mapHeadCalibration = null;

			if (m_clsHeadCalibration.TryGetValue(eHead, out mapHeadCalibration))
			{
				mapHeadCalibration.TryGetValue(eOrientation, out clsInclinometerCalib);
			}

			return clsInclinometerCalib;
		}

		public bool CalculateCircles()
		{
			// Stops at the first circle that fails. A null entry only ends the loop over its own
			// head's chips, with bRet still true, so the remaining heads are still processed.
			bool bRet = true;

			foreach (Dictionary<ChipOrientation, InclinometerCalib> mapCalibration in m_clsHeadCalibration.Values)
			{
				foreach (InclinometerCalib clsCalib in mapCalibration.Values)
				{
					if ((clsCalib == null) || (!bRet))
					{
						break;
					}

					bRet = clsCalib.CalculateCircle();
				}

				if (!bRet)
				{
					break;
				}
			}

			return bRet;
		}

		public double GetCalibratedAngle(HeadType eHead, Dictionary<ChipOrientation, InclinometerADCReadings> mapReadings)
		{
			// Returns 0 and logs when the calibration object or the k_eChip readings are missing,
			// so a failure is indistinguishable from a true 0.
			double fAngle = 0;

			InclinometerCalib clsCalib = GetCalib(eHead, k_eChip);

			if (clsCalib != null)
			{
				InclinometerADCReadings stcRawReadings = InclinometerADCReadings.Empty;

				if (mapReadings.TryGetValue(k_eChip, out stcRawReadings))
				{
					fAngle = clsCalib.GetCalibratedAngle(stcRawReadings);
				}
				else
				{
					Log.Instance().Err("{0}: No ADC readings for {1}{2}", GetType(), eHead, k_eChip);
				}
			}
			else
			{
				Log.Instance().Err("{0}: No inclinometer calibration object for {1}{2}", GetType(), eHead, k_eChip);
			}

			return fAngle;
		}

		public InclinometerADCReadings AdjustForTemp(HeadType eHead, ChipOrientation eChip, InclinometerADCReadings stcRawReadings, double fCurrentTemp)
		{
			InclinometerADCReadings stcAdjustedReadings;

			InclinometerCalib clsCalib = GetCalib(eHead, eChip);

			// Without a calibration object the raw readings are returned unchanged.
			if (clsCalib == null)
			{
				Log.Instance().Err("{0}: No calibration object for {1}:{2} chip", GetType(), eHead, eChip);

				stcAdjustedReadings = stcRawReadings;
			}
			else
			{
				stcAdjustedReadings = clsCalib.AdjustForTemp(stcRawReadings, fCurrentTemp);
			}

			return stcAdjustedReadings;
		}

		public double AdjustAngle(HeadType eHead, double fAngle)
		{
			// Normalises to plus or minus 180. It finds a start row by nominal, then the row
			// within 19 either side whose actual is nearest. An exact hit returns that row's
			// nominal; otherwise a quadratic through four rows is evaluated. With no table or an
			// out-of-range start, the angle passes through, and every result is normalised to
			// 0..360.
			Log.Instance().Info("{0} angle in: {1}", eHead, fAngle);

			fAngle = AngleUtil.Normalise180(fAngle);

			Log.Instance().Info("Angle normalised: {0}", fAngle);

			double fCalibAngle;

			AngleCal[] astcAngleCal;

			if (eHead == HeadType.eHEAD_A)
			{
				astcAngleCal = m_astcACalibData;
			}
			else
			{
				astcAngleCal = m_astcBCalibData;
			}

			if (astcAngleCal == null || astcAngleCal.Count() == 0)
			{
				Log.Instance().Info("No calib data for head {0}", eHead);

				fCalibAngle = fAngle;
			}
			else
			{
				// Find the entry for this nominal angle
				// Note that at both ends of the sorted array we have repeated entries to allow 
				// for wraparound in both directions in the angle range
				int nMinRowIndex = -1;

				// A coarse scan by nominal over the unpadded rows; the tables ascend by nominal.
				// Reaching the first right padding row means fAngle is above every real nominal,
				// which wraps round to the first real row.
				for (int nInitialRowIndex = k_nNumWraparoundRows; nInitialRowIndex <= astcAngleCal.Count() - k_nNumWraparoundRows; ++nInitialRowIndex)
				{
					if (astcAngleCal[nInitialRowIndex].Nominal >= fAngle)
					{
						if (nInitialRowIndex == (astcAngleCal.Count() - k_nNumWraparoundRows))
						{
							// We must have gone past this point in the coarse search where
							// m_astcACalibData == A - 360
							// (approx min duplicated wraparound point)
							nMinRowIndex = k_nNumWraparoundRows;
						}
						else
						{
							nMinRowIndex = nInitialRowIndex;
						}

						break;
					}
				}

				// Catches -1, meaning no row was found, and any padding row.
				if ((nMinRowIndex < k_nNumWraparoundRows) ||
					(nMinRowIndex >= (astcAngleCal.Count() - k_nNumWraparoundRows)))
				{// Calibration indexes include the wraparound duplicate entries
					Log.Instance().Err("Invalid angle calib row index {0}: head={1} angle={2}", nMinRowIndex, eHead, fAngle);
					fCalibAngle = fAngle;
				}
				else
				{
					Log.Instance().Info("Initial angle calib head={0} row index {1}", eHead, nMinRowIndex);
					Log.Instance().Info("Initial match: nom={0}, actual={1}", astcAngleCal[nMinRowIndex].Nominal, astcAngleCal[nMinRowIndex].Actual);

					double fNomActualDiff = Math.Abs(AngleDiff(fAngle, astcAngleCal[nMinRowIndex].Actual));

					int nActualRowIndex = nMinRowIndex;

					// The refinement compares actuals by wrapped difference, so it can move away
					// from the nominal-based start. Because nMinRowIndex lies between 20 and Count
					// - 21, the search window stays between 1 and Count - 2.
					for (int nSearchRowIndex = nMinRowIndex - (k_nNumWraparoundRows - 1); nSearchRowIndex <= nMinRowIndex + (k_nNumWraparoundRows - 1); ++nSearchRowIndex)
					{
						double fTestNomActDiff = Math.Abs(AngleDiff(fAngle, astcAngleCal[nSearchRowIndex].Actual));

						if (fTestNomActDiff < fNomActualDiff)
						{// This angle actual is closer to the version we are adjusting
							fNomActualDiff = fTestNomActDiff;

							nActualRowIndex = nSearchRowIndex;
						}
					}

					if (nMinRowIndex != nActualRowIndex)
					{
						Log.Instance().Info("Updated angle calib head={0} row index {1}", eHead, nMinRowIndex);

						nMinRowIndex = nActualRowIndex;
					}


					Log.Instance().Info("Better match: nom={0}, actual={1}", astcAngleCal[nMinRowIndex].Nominal, astcAngleCal[nMinRowIndex].Actual);

					// An actual within 1e-6 degrees returns its nominal without fitting.
					if (fNomActualDiff <= k_fAngleErr)
					{
						fCalibAngle = astcAngleCal[nMinRowIndex].Nominal;
					}
					else
					{
						// Calculate the constants for a quadratic fit
						int nNumBelow;
						int nNumAbove;
						// Takes one row below and two above when the match's actual is under
						// fAngle, otherwise two below and one above. With ascending actuals this
						// keeps fAngle in the middle interval of the four rows.
						if (astcAngleCal[nMinRowIndex].Actual < fAngle)
						{
							nNumBelow = 1;
							nNumAbove = 2;
						}
						else
						{
							nNumBelow = 2;
							nNumAbove = 1;
						}

						// Moves the four-row window back inside the array if it would run off
						// either end.
						if ((nMinRowIndex - nNumBelow) < 0)
						{
							Log.Instance().Err("Wraparound breach: row={0} angle={1}", nMinRowIndex, fAngle);
							nMinRowIndex = nNumBelow;
						}
						else if ((nMinRowIndex + nNumAbove) >= astcAngleCal.Count())
						{
							Log.Instance().Err("Wraparound breach: row={0} angle={1}", nMinRowIndex, fAngle);
							nMinRowIndex = astcAngleCal.Count() - nNumAbove - 1;
						}

						double[] afCalibActual = new double[4];

						double[] afCalibNominal = new double[4];

						int nCalibRowIndex;
						int nCalibIndex;
						for (nCalibRowIndex = nMinRowIndex - nNumBelow, nCalibIndex = 0;
							(nCalibRowIndex <= nMinRowIndex + nNumAbove) && (nCalibIndex < 4);
							++nCalibRowIndex, ++nCalibIndex)
						{
							afCalibActual[nCalibIndex] = astcAngleCal[nCalibRowIndex].Actual;

							afCalibNominal[nCalibIndex] = astcAngleCal[nCalibRowIndex].Nominal;
						}

						Log.Instance().Info("Quad pts nom: {0}, {1}, {2}, {3}",
							astcAngleCal[nMinRowIndex - 2].Nominal,
							astcAngleCal[nMinRowIndex - 1].Nominal,
							astcAngleCal[nMinRowIndex].Nominal,
							astcAngleCal[nMinRowIndex + 1].Nominal);
						Log.Instance().Info("Quad pts actual: {0}, {1}, {2}, {3}",
							astcAngleCal[nMinRowIndex - 2].Actual,
							astcAngleCal[nMinRowIndex - 1].Actual,
							astcAngleCal[nMinRowIndex].Actual,
							astcAngleCal[nMinRowIndex + 1].Actual);

						double fA;
						double fB;
						double fC;
						// Fits fA, fB and fC mapping the four actuals to their nominals; the curve
						// is then evaluated at fAngle.
						AngleUtil.SolveQuadratic(afCalibActual, afCalibNominal, out fA, out fB, out fC);

						// Puts fAngle on the same side of plus or minus 180 as the window's first
						// nominal before evaluating: nominal -175 with fAngle 178 gives 178 - 360
						// = -182.
						NormaliseAngleSignsAt180(afCalibNominal[0], ref fAngle);
						fCalibAngle = (fA * (fAngle * fAngle)) + (fB * fAngle) + fC;
					}
				}
			}

			Log.Instance().Info("head={0}, raw={1}, adjusted={2}", eHead, fAngle, fCalibAngle);

			return AngleUtil.Normalise360(fCalibAngle);
		}

		#endregion

		#region Public Properties

		public InclinometerCalibData.HeaderRow CalibFileHeader
		{
			get
			{
				// Creates the single header row on first access, so every read and write uses row
				// 0.
				if (m_clsCalibData.Header.Rows.Count == 0)
				{
					m_clsCalibData.Header.AddHeaderRow(m_clsCalibData.Header.NewHeaderRow());
				}

				return m_clsCalibData.Header[0];
			}
		}

		#endregion

		#region Private Helpers

		private void LayoutCalibData()
		{
			// The optimisation does not require a nominal value of 0 for the actual angle values
			// That would lead to any optimisation fitting to 360 equally well as 0
			// So they offset the nominal values by the initial head data
			// This then also requires the first point to be at -360, which we will remove if present
			int nAngleCalibRows = m_clsCalibData.AnglePair.Rows.Count;
			if (nAngleCalibRows >= 2)
			{
				double fAngleDiff = AngleDiff(m_clsCalibData.AnglePair[0].Angle, m_clsCalibData.AnglePair[nAngleCalibRows - 1].Angle);

				fAngleDiff = Math.Abs(fAngleDiff);

				if (fAngleDiff <= k_fAngleErr)
				{
					m_clsCalibData.AnglePair.Rows.RemoveAt(nAngleCalibRows - 1);

					--nAngleCalibRows;
				}
			}

			double fHeadAOffset = CalibFileHeader.AOffset;

			double fHeadBOffset = CalibFileHeader.BOffset;

			// Sorting by descending Angle and negating gives ascending nominals: stored angles
			// 0..355 with zero offset become -355..0. Each entry pairs that nominal with the
			// head's own actual column.
			IEnumerable<AngleCal> queryA = from clsCalib in m_clsCalibData.AnglePair.Cast<InclinometerCalibData.AnglePairRow>()
											orderby clsCalib.Angle descending
											select new AngleCal(-clsCalib.Angle + fHeadAOffset, clsCalib.A);

			IEnumerable<AngleCal> queryB = from clsCalib in m_clsCalibData.AnglePair.Cast<InclinometerCalibData.AnglePairRow>()
											orderby clsCalib.Angle descending
											select new AngleCal(-clsCalib.Angle + fHeadBOffset, clsCalib.B);

			AngleCal[] rawWithWraparoundPointsA = queryA.ToArray<AngleCal>(); // This executes the query once only

			AngleCal[] rawWithWraparoundPointsB = queryB.ToArray<AngleCal>(); // This executes the query once only

			// The optimisation code is intolerant of different algorithms in handling wrap-around points
			// So just perform the datafix transformation
			NormaliseAngleSignsAt180(rawWithWraparoundPointsA);

			NormaliseAngleSignsAt180(rawWithWraparoundPointsB);

			// 1[a]. Construct Beginning wraparounds
			var leftWraparoundInfinitesimalsA = new AngleCal[k_nNumWraparoundRows];
			var leftWraparoundInfinitesimalsB = new AngleCal[k_nNumWraparoundRows];

			// 2[a]. Construct End(Right) wraparounds
			var rightWraparoundInfinitesimalsA = new AngleCal[k_nNumWraparoundRows];
			var rightWraparoundInfinitesimalsB = new AngleCal[k_nNumWraparoundRows];
			
			// 3. Perform the wraparound datafix
			for (int nCalibIndex = 0; nCalibIndex < k_nNumWraparoundRows; nCalibIndex++)
			{
				int nStartRowIndex = nCalibIndex;
				// Left padding copies the last 20 rows down by 360 and right padding copies the
				// first 20 up by 360: with nominals -355..0 over 72 rows, the left padding covers
				// -455..-360 and the right padding 5..100.
				int nEndRowIndex = nAngleCalibRows - k_nNumWraparoundRows + nCalibIndex;

				leftWraparoundInfinitesimalsA[nCalibIndex] = new AngleCal(rawWithWraparoundPointsA[nEndRowIndex].Nominal - k_fOneRotation,
											 rawWithWraparoundPointsA[nEndRowIndex].Actual - k_fOneRotation);

				rightWraparoundInfinitesimalsA[nCalibIndex] = new AngleCal(rawWithWraparoundPointsA[nStartRowIndex].Nominal + k_fOneRotation,
											  rawWithWraparoundPointsA[nStartRowIndex].Actual + k_fOneRotation);

				leftWraparoundInfinitesimalsB[nCalibIndex] = new AngleCal(rawWithWraparoundPointsB[nEndRowIndex].Nominal - k_fOneRotation,
											 rawWithWraparoundPointsB[nEndRowIndex].Actual - k_fOneRotation);


				rightWraparoundInfinitesimalsB[nCalibIndex] = new AngleCal(rawWithWraparoundPointsB[nStartRowIndex].Nominal + k_fOneRotation,
											  rawWithWraparoundPointsB[nStartRowIndex].Actual + k_fOneRotation);
			}

			// 3[a].Change the calib arrays completely!
			m_astcACalibData = ((leftWraparoundInfinitesimalsA.Concat(rawWithWraparoundPointsA)).Concat(rightWraparoundInfinitesimalsA)).ToArray();

			m_astcBCalibData = ((leftWraparoundInfinitesimalsB.Concat(rawWithWraparoundPointsB)).Concat(rightWraparoundInfinitesimalsB)).ToArray();
		}

		private void NormaliseAngleSignsAt180(AngleCal[] astcAngleCal)
		{
			// Each element's Actual is rewritten in place through the array.
			if (astcAngleCal == null)
			{
				Log.Instance().Warn("{0}:NormaliseAngleSigns - NULL AngleCal array", GetType());
				return;
			}

			for (int nIndex = 0; nIndex < astcAngleCal.Count(); ++nIndex)
			{
				double fAngle = astcAngleCal[nIndex].Actual;

				NormaliseAngleSignsAt180(astcAngleCal[nIndex].Nominal, ref fAngle);

				astcAngleCal[nIndex].Actual = fAngle;
			}
		}

		private void NormaliseAngleSignsAt180(double fRefAngle, ref double rfAngle)
		{
			// Acts only within 10 degrees of plus or minus 180, where the two values sit on
			// opposite ends: reference 175 with angle -178 gives 182.
			if (fRefAngle < -170 && rfAngle > 170)
			{
				rfAngle = rfAngle - k_fOneRotation;
			}
			else if (fRefAngle > 170 && rfAngle < -170)
			{
				rfAngle = rfAngle + k_fOneRotation;
			}
		}

		private void LayoutTempOffsetData()
		{
			foreach (var mapCalibration in m_clsHeadCalibration)
			{
				foreach (var mapOrientation in mapCalibration.Value)
				{
					mapOrientation.Value.LayoutTempOffsetData();
				}
			}
		}

		private static double AngleDiff(double fAngle1, double fAngle2)
		{
			// A wrapped difference, so 359 and 1 differ by -2 rather than 358.
			return AngleUtil.Normalise180(fAngle1 - fAngle2);
		}

		private static double GetAngle(HeadType eHead, InclinometerCalibData.AnglePairRow clsRow)
		{
			// Takes the head's own column normalised to 0..360; any other head type logs and gives
			// 0.
			double fRet = 0;

			switch (eHead)
			{
				case HeadType.eHEAD_A:
					fRet = AngleUtil.Normalise360(clsRow.A);
					break;

				case HeadType.eHEAD_B:
					fRet = AngleUtil.Normalise360(clsRow.B);
					break;

				default:
					Log.Instance().Err("HeadPairInclinometerCalib::GetAngle - Invalid head type {0}", eHead);
					fRet = 0;
					break;
			}

			return fRet;
		}

		private static double RowAngleDiff(HeadType eHead, InclinometerCalibData.AnglePairRow clsRow)
		{
			// Head A's nominal is the negated Angle and head B's is Angle as stored; the result is
			// the wrapped nominal-minus-actual difference.
			double fHeadAngle = GetAngle(eHead, clsRow);
			double fNominalAngle = clsRow.Angle;

			if (eHead == HeadType.eHEAD_A)
			{// Nominal angle is -angle for this head due to optics
				fNominalAngle = -fNominalAngle;
			}

			return AngleDiff(fNominalAngle, fHeadAngle);
		}

		private static string GetCalibFilename(string strPath, int nShortAddrA, int nShortAddrB)
		{
			return GetCalibFilename(strPath, string.Format("{0:X4}", nShortAddrA), string.Format("{0:X4}", nShortAddrB));
		}

		private static string GetCalibFilename(string strPath, string strShortAddrA, string strShortAddrB)
		{
			// Short addresses 26 and 688 give "InclinometerCalib001A-02B0.xml" under the full path
			// of strPath.
			return Path.Combine(Path.GetFullPath(strPath), string.Format("InclinometerCalib{0}-{1}.xml", strShortAddrA, strShortAddrB));
		}

		private bool ValidateHeadRow(HeadType eHead)
		{
			// True when any row of this head type has both address and date set.
			bool bRet = false;

			foreach (InclinometerCalibData.HeadRow clsHead in m_clsCalibData.Head)
			{
				if (!clsHead.IsTypeNull() && clsHead.Type == eHead.ToString() &&
					!clsHead.IsShortAddressNull() && !clsHead.IsCalibDateNull())
				{
					bRet = true;

					break;
				}
			}

			return bRet;
		}

		private string GetShortAddr(HeadType eHead)
		{
			// Empty when no row has an address, and that empty string then goes into the file
			// name.
			string strRet = string.Empty;

			foreach (InclinometerCalibData.HeadRow clsHead in m_clsCalibData.Head)
			{
				if (!clsHead.IsTypeNull() && clsHead.Type == eHead.ToString() && !clsHead.IsShortAddressNull())
				{
					strRet = clsHead.ShortAddress;

					break;
				}
			}

			return strRet;
		}

		#endregion

		#region Private Implementation
		/// <summary>
		/// Head type to chip orientation to calibration, filled in the constructor; Clear empties
		/// each calibration but keeps the map.
		/// </summary>
		private Dictionary<HeadType, Dictionary<ChipOrientation, InclinometerCalib>>
			m_clsHeadCalibration = new Dictionary<HeadType, Dictionary<ChipOrientation, InclinometerCalib>>(); 

		/// <summary>
		/// Shared with every InclinometerCalib; this DataSet is what ReadXml and WriteXml read and
		/// write.
		/// </summary>
		private InclinometerCalibData
			m_clsCalibData = new InclinometerCalibData();

		/// <summary>
		/// Padded lookup tables built by LayoutCalibData. AdjustAngle uses the A table for head A
		/// and the B table for any other head, and passes angles through while a table is null.
		/// </summary>
		private AngleCal[] m_astcACalibData;

		private AngleCal[] m_astcBCalibData;

		/// <summary>
		/// A nominal and actual angle pair in degrees; Actual is settable so the sign fix near 180
		/// can change array elements in place.
		/// </summary>
		private struct AngleCal
		{
			public AngleCal(double fNom, double fAct)
			{
				m_fNominal = fNom;
				m_fActual = fAct;
			}

			public double Nominal
			{
				get { return m_fNominal; }
			}

			public double Actual
			{
				get { return m_fActual; }
				set { m_fActual = value; }
			}

			public override string ToString()
			{
				return String.Format("Nominal: {0:+000.000;-000.000}, Actual: {1:+000.000;-000.000}", Nominal, Actual);
			}

			private double
				m_fNominal;

			private double
				m_fActual;
		}

		#endregion
	}

	#endregion
}
