/*
 * Gives a DataTable typed rows: the derived table passes a factory that NewRowFromBuilder calls
 * whenever the DataTable creates a row, so the rows in Rows are TRow and the indexer and
 * enumerator can cast them back.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Base of the tables of the typed data sets (ZigBitConfig, InclinometerCalibData): rows of type TRow,
    /// enumerable as TRow.
    /// </summary>
    public class TypedDataTable<TRow> : DataTable, IEnumerable<TRow> where TRow : DataRow
    {
        protected TypedDataTable(string strTableName, Func<DataRowBuilder, TRow> fncCreateRow)
            : base(strTableName)
        {
            m_fncCreateRow = fncCreateRow;
        }

        /// <summary>
        /// An out-of-range index throws from the underlying DataRowCollection.
        /// </summary>
        public TRow this[int nIndex]
        {
            get { return (TRow)Rows[nIndex]; }
        }

        public IEnumerator<TRow> GetEnumerator()
        {
            // Rows marked deleted but not yet accepted are still in Rows and are yielded too.
            foreach (DataRow clsRow in Rows)
            {
                yield return (TRow)clsRow;
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        protected DataColumn AddColumn(string strName, Type clsType)
        {
            return Columns.Add(strName, clsType);
        }

        protected override DataRow NewRowFromBuilder(DataRowBuilder clsBuilder)
        {
            return m_fncCreateRow(clsBuilder);
        }

        /// <summary>
        /// Reports TRow to the base DataTable as its row type, matching what the factory builds.
        /// </summary>
        protected override Type GetRowType()
        {
            return typeof(TRow);
        }

        private readonly Func<DataRowBuilder, TRow> m_fncCreateRow;
    }
}
