using System.Data;
using System.Windows.Forms;
using Xunit;

public class WjDataGridTests
{
    [Fact]
    public void CountsTheColumnsOfTheTableStyle()
    {
        var table = new DataTable("items");
        table.Columns.Add("code");
        table.Columns.Add("name");
        var style = new DataGridTableStyle { MappingName = "items" };
        using (var grid = new WjDataGrid.WjDataGrid())
        {
            grid.TableStyles.Add(style);
            style.GridColumnStyles.Add(new DataGridTextBoxColumn { MappingName = "code" });
            style.GridColumnStyles.Add(new DataGridTextBoxColumn { MappingName = "name" });
            grid.DataSource = new DataView(table);
            Assert.Equal(2, grid.GetGridColCount());
        }
    }
}
