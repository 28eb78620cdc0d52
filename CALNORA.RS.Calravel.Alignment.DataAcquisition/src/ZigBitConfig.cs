/*
 * Describes the ZigBit network as a DataSet of three typed tables on TypedDataTable: PAN settings,
 * the handheld's short and extended addresses, and the paired heads by short address and type. The
 * constructor adds all three tables, so a new instance has the schema and no rows. PAN and
 * Handheld rows are made with New...Row, filled, then added with Add...Row, whereas HeadsDataTable
 * builds, fills and adds a row in one call and can remove it again. Typed getters cast the stored
 * value and throw on DBNull, so the Is...Null methods are checked first where a column may be
 * empty.
 */
using System.Data;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// The ZigBit network configuration kept in ZigBitConfig.xml: the PANs, the handheld's addresses and the paired heads.
    /// </summary>
    public class ZigBitConfig : DataSet
    {
        /// <summary>
        /// The DataSet name becomes the XML root element name when the set is read or written.
        /// </summary>
        public ZigBitConfig()
            : base("ZigBitConfig")
        {
            Tables.Add(PAN = new PANDataTable());
            Tables.Add(Handheld = new HandheldDataTable());
            Tables.Add(Heads = new HeadsDataTable());
        }

        public PANDataTable PAN { get; private set; }

        public HandheldDataTable Handheld { get; private set; }

        public HeadsDataTable Heads { get; private set; }

        public class PANDataTable : TypedDataTable<PANRow>
        {
            public PANDataTable()
                : base("PAN", clsBuilder => new PANRow(clsBuilder))
            {
                // None of the PAN columns has a default, so each is DBNull until set.
                AddColumn("PairingId", typeof(long));
                AddColumn("PortName", typeof(string));
                AddColumn("OperatingId", typeof(long));
                AddColumn("ChannelMask", typeof(int));
                AddColumn("UseHandshaking", typeof(bool));
            }

            /// <summary>
            /// The new row is detached; it joins the table only when passed to AddPANRow.
            /// </summary>
            public PANRow NewPANRow() { return (PANRow)NewRow(); }

            public void AddPANRow(PANRow clsRow) { Rows.Add(clsRow); }
        }

        public class PANRow : DataRow
        {
            internal PANRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            /// <summary>
            /// Each getter casts the stored value, so a DBNull column throws InvalidCastException;
            /// check the matching Is...Null first.
            /// </summary>
            public long PairingId { get { return (long)this["PairingId"]; } set { this["PairingId"] = value; } }
            public string PortName { get { return (string)this["PortName"]; } set { this["PortName"] = value; } }
            public long OperatingId { get { return (long)this["OperatingId"]; } set { this["OperatingId"] = value; } }
            public int ChannelMask { get { return (int)this["ChannelMask"]; } set { this["ChannelMask"] = value; } }
            public bool UseHandshaking { get { return (bool)this["UseHandshaking"]; } set { this["UseHandshaking"] = value; } }

            public bool IsPairingIdNull() { return IsNull("PairingId"); }
            public bool IsPortNameNull() { return IsNull("PortName"); }
            public bool IsOperatingIdNull() { return IsNull("OperatingId"); }
            public bool IsChannelMaskNull() { return IsNull("ChannelMask"); }
            public bool IsUseHandshakingNull() { return IsNull("UseHandshaking"); }
        }

        public class HandheldDataTable : TypedDataTable<HandheldRow>
        {
            public HandheldDataTable()
                : base("Handheld", clsBuilder => new HandheldRow(clsBuilder))
            {
                // ShortAddress is an int here but a string in InclinometerCalibData's Head table,
                // so a value moving between the two sets has to be converted.
                AddColumn("ShortAddress", typeof(int));
                AddColumn("ExtendedAddress", typeof(long));
            }

            public HandheldRow NewHandheldRow() { return (HandheldRow)NewRow(); }

            public void AddHandheldRow(HandheldRow clsRow) { Rows.Add(clsRow); }
        }

        public class HandheldRow : DataRow
        {
            internal HandheldRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            public int ShortAddress { get { return (int)this["ShortAddress"]; } set { this["ShortAddress"] = value; } }
            public long ExtendedAddress { get { return (long)this["ExtendedAddress"]; } set { this["ExtendedAddress"] = value; } }

            public bool IsShortAddressNull() { return IsNull("ShortAddress"); }
            public bool IsExtendedAddressNull() { return IsNull("ExtendedAddress"); }
        }

        public class HeadsDataTable : TypedDataTable<HeadsRow>
        {
            public HeadsDataTable()
                : base("Heads", clsBuilder => new HeadsRow(clsBuilder))
            {
                AddColumn("ShortAddress", typeof(int));
                AddColumn("Type", typeof(string));
            }

            /// <summary>
            /// Both columns are set before Rows.Add, so the row joins the table already filled, and
            /// it is returned so the caller can keep it for RemoveHeadsRow. No unique constraint is
            /// declared, so adding the same short address twice gives two rows.
            /// </summary>
            public HeadsRow AddHeadsRow(int nShortAddress, string strType)
            {
                HeadsRow clsRow = (HeadsRow)NewRow();
                clsRow.ShortAddress = nShortAddress;
                clsRow.Type = strType;
                Rows.Add(clsRow);
                return clsRow;
            }

            /// <summary>
            /// Rows.Remove takes the row out of the collection at once, the same as Delete followed
            /// by AcceptChanges, rather than leaving it marked deleted.
            /// </summary>
            public void RemoveHeadsRow(HeadsRow clsRow) { Rows.Remove(clsRow); }
        }

        public class HeadsRow : DataRow
        {
            internal HeadsRow(DataRowBuilder clsBuilder) : base(clsBuilder) { }

            /// <summary>
            /// HeadsRow has no null checks, so reading a column that was never set throws
            /// InvalidCastException.
            /// </summary>
            public int ShortAddress { get { return (int)this["ShortAddress"]; } set { this["ShortAddress"] = value; } }
            public string Type { get { return (string)this["Type"]; } set { this["Type"] = value; } }
        }
    }
}
