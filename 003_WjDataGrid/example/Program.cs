using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

// A WjDataGrid over a small table whose style hides one column (width 0), with a pick list
// below the Unit column: Enter moves down, Down enters the list while it shows.
static class Program
{
    [STAThread]
    static void Main()
    {
        var table = new DataTable("orders");
        var style = new DataGridTableStyle { MappingName = "orders" };
        foreach (var column in new[] { "Item:120", "Id:0", "Quantity:80", "Unit:80" })
        {
            var parts = column.Split(':');
            table.Columns.Add(parts[0]);
            style.GridColumnStyles.Add(new DataGridTextBoxColumn { MappingName = parts[0], HeaderText = parts[0], Width = int.Parse(parts[1]) });
        }
        table.Rows.Add("Apples", "1", "3", "kg");
        table.Rows.Add("Milk", "2", "2", "l");
        table.Rows.Add("Eggs", "3", "12", "pcs");

        var grid = new WjDataGrid.WjDataGrid { Location = new Point(10, 10), Size = new Size(380, 150), KeyEnterMode = 1, ListGotoCell = true };
        grid.TableStyles.Add(style);
        grid.DataSource = new DataView(table);

        var units = new ListBox { Location = new Point(236, 90), Size = new Size(100, 60) };
        units.Items.AddRange(new object[] { "kg", "l", "pcs" });
        grid.HshList["3"] = units;
        grid.CurrentCellChanged += (s, e) =>
        {
            units.Visible = grid.CurrentCell.ColumnNumber == 3;
            grid.ListShow = units.Visible ? 1 : 0;
        };
        units.Visible = false;
        // The host's part of Enter in the list, which the grid turns into F16: the item goes into the
        // cell, once the grid's edit box, still holding the old text, is dropped.
        units.KeyDown += (s, e) =>
        {
            if (e.KeyCode != Keys.F16 || units.SelectedItem == null) return;
            grid.EndEdit(style.GridColumnStyles[3], grid.CurrentRowIndex, true);
            grid[grid.CurrentCell] = units.SelectedItem;
            grid.Focus();
        };
        grid.Controls.Add(units);

        var form = new Form { Text = "Orders", ClientSize = new Size(400, 230) };
        form.Controls.Add(grid);
        Application.Run(form);
    }
}
