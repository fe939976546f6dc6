/*
 * Adds one extra row, such as (All) or (Blank) with ID -1, to a DataTable used as a drop-down
 * source, either at a position or at the end. Every public method forwards to the generic
 * AddDropDownItemAt, which does nothing when addExtra is false.
 */
using System.Data;

namespace Alvinex.Core.Utilities.Common
{
    public static class DropDownHelper
    {
        /// <summary>
        /// All and Blank share ID -1, so their two rows differ only in display text.
        /// </summary>
        public const int ComboBoxAllIndex = -1;
        public const string ComboBoxAllValue = "(All)";
        
        public const int ComboBoxBlankIndex = -1;
        public const string ComboBoxBlankValue = "(Blank)";
        
        public static void AddDropDownItemAt(ref DataTable table, int index, bool addExtra, string colIdName, string colNameName)
        {
            // The int index converts to a non-null int?, so this overload always inserts at that
            // position and never appends.
            AddDropDownItemAt(ref table, index, addExtra, colIdName, ComboBoxAllIndex, colNameName, ComboBoxAllValue);
        }

        /// <summary>
        /// The named columns must exist and accept the given values. A null index appends;
        /// otherwise DataRowCollection.InsertAt places the row, and an index past the row count
        /// appends it.
        /// </summary>
        public static void AddDropDownItemAt<T>(ref DataTable table, int? index, bool addExtra, string colIdName, T colIdValue, string colNameName, string colNameValue)
        {
            if (addExtra)
            {
                DataRow newRow = table.NewRow();
                newRow[colIdName] = colIdValue;
                newRow[colNameName] = colNameValue;

                if (index == null)
                {
                    table.Rows.Add(newRow);
                }
                else
                {
                    table.Rows.InsertAt(newRow, index.Value);
                }
            }
        }

        public static void AppendDropDownItem<T>(ref DataTable table, bool addExtra, string colIdName, T colIdValue, string colNameName, string colNameValue)
        {
            AddDropDownItemAt(ref table, null, addExtra, colIdName, colIdValue, colNameName, colNameValue);
        }

        public static void AppendDefaultDropDownItem(ref DataTable table, bool addExtra, string colIdName, string colNameName)
        {
            AddDropDownItemAt(ref table, null, addExtra, colIdName, ComboBoxAllIndex, colNameName, ComboBoxAllValue);
        }

        public static void AppendBlankDropDownItem(ref DataTable table, bool addExtra, string colIdName, string colNameName)
        {
            AddDropDownItemAt(ref table, null, addExtra, colIdName, ComboBoxBlankIndex, colNameName, ComboBoxBlankValue);
        }

        /// <summary>
        /// Unlike the other helpers it takes no addExtra flag and always inserts at position 0.
        /// </summary>
        public static void PrependDropDownItem<T>(ref DataTable table, string colIdName, T colIdValue, string colNameName, string colNameValue)
        {
            AddDropDownItemAt(ref table, 0, true, colIdName, colIdValue, colNameName, colNameValue);
        }

        public static void PrependDefaultDropDownItem(ref DataTable table, bool addExtra, string colIdName, string colNameName)
        {
            AddDropDownItemAt(ref table, 0, addExtra, colIdName, ComboBoxAllIndex, colNameName, ComboBoxAllValue);
        }

        public static void PrependBlankDropDownItem(ref DataTable table, bool addExtra, string colIdName, string colNameName)
        {
            AddDropDownItemAt(ref table, 0, addExtra, colIdName, ComboBoxBlankIndex, colNameName, ComboBoxBlankValue);
        }
    }
}
