using System;
using System.Windows.Forms;

// A form holding a ListViewUpDown with a few column settings: Up and Down move the selected
// row, a double-click edits it.
static class Program
{
    [STAThread]
    static void Main()
    {
        var control = new ListViewUpDown.ListViewUpDown { Dock = DockStyle.Fill };
        foreach (var row in new[] { "id,No.,,", "name,Name,,", "qty,Quantity,sum,Total quantity", "price,Price,avg,Average price" })
            control.LstMain.Items.Add(new ListViewItem(row.Split(',')));
        var form = new Form { Text = "Column settings", ClientSize = control.Size };
        form.Controls.Add(control);
        Application.Run(form);
    }
}
