using System.Collections.Generic;
using System.Data;

namespace BRAVOVIA.ServiceDongBo
{
    /// <summary>
    /// The service's settings, licence check and helpers are those of HoaDonBangKeToXML_V2.Common;
    /// this class adds the copying of the client's rows into the web database's data sets.
    /// </summary>
    public class Common : HoaDonBangKeToXML_V2.Common
    {
        /// <summary>
        /// Appends every row of the source's first table to the destination's first table,
        /// copying the columns that both hold.
        /// </summary>
        public static void FillDataSet(DataSet src, ref DataSet dst)
        {
            DataTable des = dst.Tables[0];
            foreach (DataRow row in src.Tables[0].Rows)
            {
                DataRow newRow = des.NewRow();
                CopyColumns(row, newRow, null);
                des.Rows.Add(newRow);
            }
        }

        /// <summary>
        /// Matches the source rows to the destination rows on keyColumn: a matched row takes the
        /// shared columns except the identity column (table name + "ID" unless idColumn is given),
        /// and a source row without a match is added with all shared columns.
        /// </summary>
        public static void FillDataSetOnly_ExistData(DataSet src, ref DataSet dst, string keyColumn, string idColumn = null)
        {
            DataTable des = dst.Tables[0];
            if (idColumn == null) idColumn = des.TableName + "ID";
            var matched = new HashSet<DataRow>();
            foreach (DataRow row in src.Tables[0].Rows)
            {
                DataRow target = null;
                foreach (DataRow old in des.Rows)
                {
                    if (!matched.Contains(old) && CheckNullString(old[keyColumn]) == CheckNullString(row[keyColumn]))
                    {
                        target = old;
                        break;
                    }
                }
                if (target == null)
                {
                    target = des.NewRow();
                    CopyColumns(row, target, null);
                    des.Rows.Add(target);
                }
                else
                {
                    CopyColumns(row, target, idColumn);
                }
                matched.Add(target);
            }
        }

        private static void CopyColumns(DataRow src, DataRow dst, string skipColumn)
        {
            foreach (DataColumn col in src.Table.Columns)
            {
                if (dst.Table.Columns.Contains(col.ColumnName) && string.Compare(col.ColumnName, skipColumn, true) != 0)
                    dst[col.ColumnName] = src[col];
            }
        }
    }
}
