/*
 * Holds one calibration as an ADO.NET DataSet of five typed tables built on TypedDataTable, each
 * row class reading and writing its columns by name through the DataRow indexer. The constructor
 * creates and adds every table, so a new instance has the full schema but no rows. Where a table
 * offers them, rows are made with its New...Row method, filled, then added with the matching
 * Add...Row. Typed getters cast the stored value, so callers check the Is...Null method before
 * reading a column that may be empty.
 */
using System;
using System.Data;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// A head pair's inclinometer calibration, kept in InclinometerCalib{A}-{B}.xml: the chips' readings at the four
    /// positions, their temperature offsets, the file header, the heads and the angle pairs.
    /// </summary>
    public class InclinometerCalibData : DataSet
    {
        /// <summary>
        /// The DataSet name passed to the base becomes the root element name when the set is
        /// written to or read from XML.
        /// </summary>
        public InclinometerCalibData()
            : base("InclinometerCalibData")
        {
            // Each property is assigned inside the Tables.Add call, so the property and the entry
            // in Tables are one object, and rows added through the property are part of the set.
            Tables.Add(CalibReading = new CalibReadingDataTable());
            Tables.Add(TempOffsets = new TempOffsetsDataTable());
            Tables.Add(Header = new HeaderDataTable());
            Tables.Add(Head = new HeadDataTable());
            Tables.Add(AnglePair = new AnglePairDataTable());
        }

        public CalibReadingDataTable CalibReading { get; private set; }

        public TempOffsetsDataTable TempOffsets { get; private set; }

        public HeaderDataTable Header { get; private set; }

        public HeadDataTable Head { get; private set; }

        public AnglePairDataTable AnglePair { get; private set; }

        public class CalibReadingDataTable : TypedDataTable<CalibReadingRow>
        {
            /// <summary>
            /// TypedDataTable calls this factory lambda for every new row, so NewRow here yields a
            /// CalibReadingRow rather than a plain DataRow.
            /// </summary>
            public CalibReadingDataTable()
                : base("CalibReading", clsBuilder => new CalibReadingRow(clsBuilder))
            {
                // Column order sets the column indexes, but the row properties look columns up by
                // name, so the names here must match the strings in CalibReadingRow exactly.
                AddColumn("HeadType", typeof(string));
                AddColumn("Orientation", typeof(string));
                AddColumn("Position", typeof(string));
                AddColumn("X", typeof(double));
                AddColumn("Y", typeof(double));
                AddColumn("Z", typeof(double));
            }

            /// <summary>
            /// The cast succeeds because of the factory above; the new row is detached and is not
            /// in the table until it is passed to AddCalibReadingRow.
            /// </summary>
            public CalibReadingRow NewCalibReadingRow() { return (CalibReadingRow)NewRow(); }

            public void AddCalibReadingRow(CalibReadingRow clsRow) { Rows.Add(clsRow); }
        }

        public class CalibReadingRow : DataRow
        {
            internal CalibReadingRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            /// <summary>
            /// Each getter casts the stored object, so reading a column that holds DBNull throws
            /// InvalidCastException.
            /// </summary>
            public string HeadType { get { return (string)this["HeadType"]; } set { this["HeadType"] = value; } }
            public string Orientation { get { return (string)this["Orientation"]; } set { this["Orientation"] = value; } }
            public string Position { get { return (string)this["Position"]; } set { this["Position"] = value; } }
            public double X { get { return (double)this["X"]; } set { this["X"] = value; } }
            public double Y { get { return (double)this["Y"]; } set { this["Y"] = value; } }
            public double Z { get { return (double)this["Z"]; } set { this["Z"] = value; } }

            /// <summary>
            /// These checks let callers test a column before its getter would throw on DBNull.
            /// </summary>
            public bool IsHeadTypeNull() { return IsNull("HeadType"); }
            public bool IsPositionNull() { return IsNull("Position"); }
            public bool IsXNull() { return IsNull("X"); }
            public bool IsYNull() { return IsNull("Y"); }
            public bool IsZNull() { return IsNull("Z"); }
        }

        /// <summary>
        /// This table has no New or Add helpers, so rows are created with the inherited NewRow,
        /// which still yields a TempOffsetsRow through the factory, and are added with Rows.Add.
        /// </summary>
        public class TempOffsetsDataTable : TypedDataTable<TempOffsetsRow>
        {
            public TempOffsetsDataTable()
                : base("TempOffsets", clsBuilder => new TempOffsetsRow(clsBuilder))
            {
                AddColumn("HeadType", typeof(string));
                AddColumn("Temp", typeof(double));
                AddColumn("XOffset", typeof(double));
                AddColumn("YOffset", typeof(double));
            }
        }

        public class TempOffsetsRow : DataRow
        {
            internal TempOffsetsRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            /// <summary>
            /// The properties are read-only; values are written through the base DataRow indexer
            /// with the column name.
            /// </summary>
            public string HeadType { get { return (string)this["HeadType"]; } }
            public double Temp { get { return (double)this["Temp"]; } }
            public double XOffset { get { return (double)this["XOffset"]; } }
            public double YOffset { get { return (double)this["YOffset"]; } }

            public bool IsHeadTypeNull() { return IsNull("HeadType"); }
            public bool IsTempNull() { return IsNull("Temp"); }
            public bool IsXOffsetNull() { return IsNull("XOffset"); }
            public bool IsYOffsetNull() { return IsNull("YOffset"); }
        }

        public class HeaderDataTable : TypedDataTable<HeaderRow>
        {
            public HeaderDataTable()
                : base("Header", clsBuilder => new HeaderRow(clsBuilder))
            {
                // The version columns have no default, so they hold DBNull until set and reading
                // them before then throws.
                AddColumn("FileVerMajor", typeof(int));
                AddColumn("FileVerMinor", typeof(int));
                AddColumn("CalibTemp", typeof(double));
                // With a default of 0.0, a new row gets zero offsets instead of DBNull, so AOffset
                // and BOffset read as zero on a row where they were never set and their getters do
                // not throw there.
                AddColumn("AOffset", typeof(double)).DefaultValue = 0.0;
                AddColumn("BOffset", typeof(double)).DefaultValue = 0.0;
            }

            public HeaderRow NewHeaderRow() { return (HeaderRow)NewRow(); }

            public void AddHeaderRow(HeaderRow clsRow) { Rows.Add(clsRow); }
        }

        public class HeaderRow : DataRow
        {
            internal HeaderRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            public int FileVerMajor { get { return (int)this["FileVerMajor"]; } set { this["FileVerMajor"] = value; } }
            public int FileVerMinor { get { return (int)this["FileVerMinor"]; } set { this["FileVerMinor"] = value; } }
            public double CalibTemp { get { return (double)this["CalibTemp"]; } set { this["CalibTemp"] = value; } }
            /// <summary>
            /// Read-only; a value other than the default is written through the DataRow indexer.
            /// </summary>
            public double AOffset { get { return (double)this["AOffset"]; } }
            public double BOffset { get { return (double)this["BOffset"]; } }

            public bool IsCalibTempNull() { return IsNull("CalibTemp"); }
        }

        public class HeadDataTable : TypedDataTable<HeadRow>
        {
            public HeadDataTable()
                : base("Head", clsBuilder => new HeadRow(clsBuilder))
            {
                // The Type and CalibDate columns are kept so callers can use the DataColumn
                // objects directly, for instance with the DataRow indexer that takes a DataColumn,
                // without repeating the names.
                TypeColumn = AddColumn("Type", typeof(string));
                AddColumn("ShortAddress", typeof(string));
                CalibDateColumn = AddColumn("CalibDate", typeof(DateTime));
            }

            public DataColumn TypeColumn { get; private set; }

            public DataColumn CalibDateColumn { get; private set; }

            public HeadRow NewHeadRow() { return (HeadRow)NewRow(); }

            public void AddHeadRow(HeadRow clsRow) { Rows.Add(clsRow); }
        }

        public class HeadRow : DataRow
        {
            internal HeadRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            public string Type { get { return (string)this["Type"]; } set { this["Type"] = value; } }
            public string ShortAddress { get { return (string)this["ShortAddress"]; } set { this["ShortAddress"] = value; } }
            /// <summary>
            /// An unset date is DBNull, so IsCalibDateNull is checked before reading CalibDate.
            /// </summary>
            public DateTime CalibDate { get { return (DateTime)this["CalibDate"]; } set { this["CalibDate"] = value; } }

            public bool IsTypeNull() { return IsNull("Type"); }
            public bool IsShortAddressNull() { return IsNull("ShortAddress"); }
            public bool IsCalibDateNull() { return IsNull("CalibDate"); }
        }

        public class AnglePairDataTable : TypedDataTable<AnglePairRow>
        {
            public AnglePairDataTable()
                : base("AnglePair", clsBuilder => new AnglePairRow(clsBuilder))
            {
                // Each row pairs an angle with an A and a B value; the columns have no defaults,
                // so all three are DBNull until set.
                AddColumn("Angle", typeof(double));
                AddColumn("A", typeof(double));
                AddColumn("B", typeof(double));
            }

            public AnglePairRow NewAnglePairRow() { return (AnglePairRow)NewRow(); }

            public void AddAnglePairRow(AnglePairRow clsRow) { Rows.Add(clsRow); }
        }

        public class AnglePairRow : DataRow
        {
            internal AnglePairRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            /// <summary>
            /// This row has no null checks, so each getter throws InvalidCastException while its
            /// column is still DBNull.
            /// </summary>
            public double Angle { get { return (double)this["Angle"]; } set { this["Angle"] = value; } }
            public double A { get { return (double)this["A"]; } set { this["A"] = value; } }
            public double B { get { return (double)this["B"]; } set { this["B"] = value; } }
        }
    }
}
