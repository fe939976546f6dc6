/*
 * Checks that the drop-down helpers add an "(All)" default item or a "(Blank)" item to a DataTable
 * or to a list of objects only when their boolean argument is true. Each item goes at the start or
 * the end as the method says, and its value and text are set through the column or property names
 * passed in.
 */
using Alvinex.Core.Utilities.Common;
using System.Data;

namespace Alvinex.Core.Tests;

public class DropDownHelperTests
{
    /// <summary>
    /// One-row table whose ID and Name columns are the value and text fields each helper call
    /// names.
    /// </summary>
    private static DataTable Table()
    {
        var table = new DataTable();
        table.Columns.Add("ID", typeof(int));
        table.Columns.Add("Name", typeof(string));
        table.Rows.Add(5, "North");
        return table;
    }

    [Fact]
    public void DataTable_items_are_prepended_or_appended_only_when_asked()
    {
        var table = Table();
        DropDownHelper.PrependDefaultDropDownItem(ref table, true, "ID", "Name");
        DropDownHelper.AppendBlankDropDownItem(ref table, true, "ID", "Name");
        // Passing false here means this append must add nothing, which the three-row check below
        // depends on.
        DropDownHelper.AppendDefaultDropDownItem(ref table, false, "ID", "Name");

        // Row order shows the prepend went to index 0 and the blank row after the existing row,
        // with nothing from the third call.
        Assert.Equal(["(All)", "North", "(Blank)"], table.Rows.Cast<DataRow>().Select(r => (string)r["Name"]));
        Assert.Equal(-1, table.Rows[0]["ID"]);
    }

    /// <summary>
    /// Item type the list helper can only fill through the "ID" and "Name" property names given in
    /// each call.
    /// </summary>
    public class Item
    {
        public int ID { get; set; }
        public string Name { get; set; } = string.Empty;
    }

    [Fact]
    public void List_items_are_set_through_the_named_properties()
    {
        IList<Item> list = new List<Item> { new() { ID = 5, Name = "North" } };
        DropDownListHelper.PrependBlankItem(ref list, true, "ID", "Name");
        DropDownListHelper.AppendDefaultItem(ref list, true, "ID", "Name");
        DropDownListHelper.AppendBlankItem(ref list, false, "ID", "Name");

        Assert.Equal(["(Blank)", "North", "(All)"], list.Select(x => x.Name));
        // The appended default item, third in the list, takes -1 as its ID, as the DataTable
        // default row does.
        Assert.Equal(-1, list[2].ID);
    }
}
