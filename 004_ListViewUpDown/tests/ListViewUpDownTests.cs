/*
 * Checks a ListViewUpDown on a shown form: its column headers and button captions, how Up and Down
 * reorder three rows while keeping the moved row selected, and how a double-click opens the edit
 * dialog filled from the row and writes back only on OK. Each test starts from the rows id, name
 * and amount, and only amount has an expression and a total name. EditRow arms a one-shot timer
 * before the double-click, so the callback runs against the open dialog from inside its modal
 * loop.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

public class ListViewUpDownTests : IDisposable
{
    readonly Form form = new Form();
    readonly ListViewUpDown.ListViewUpDown control = new ListViewUpDown.ListViewUpDown();

    public ListViewUpDownTests()
    {
        foreach (var row in new[] { "id,No.,,", "name,Name,,", "amount,Amount,sum,Total" })
            control.LstMain.Items.Add(new ListViewItem(row.Split(',')));
        form.Controls.Add(control);
        form.Show();
    }

    public void Dispose() => form.Dispose();

    string[] Names() => control.LstMain.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray();

    int Selected() => control.LstMain.SelectedIndices.Cast<int>().Single();

    // Double-clicks the row and runs edit on the dialog while it is open.
    void EditRow(int index, Action<ListViewUpDown.dialog> edit)
    {
        // The dialog edits the selected row, so the row is selected before the double-click.
        control.LstMain.Items[index].Selected = true;
        var timer = new Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            // Stopped at once so the callback runs one time; the callback has to close the dialog,
            // or the modal loop never ends.
            timer.Stop();
            edit(Application.OpenForms.OfType<ListViewUpDown.dialog>().Single());
        };
        timer.Start();
        // OnDoubleClick is protected, so reflection calls it to raise DoubleClick without mouse
        // input.
        typeof(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(control.LstMain, new object[] { EventArgs.Empty });
    }

    [Fact]
    public void ShowsFourColumnsWithUpAndDownButtons()
    {
        Assert.Equal(new[] { "Column name", "Display name", "Expression", "Total name" },
            control.LstMain.Columns.Cast<ColumnHeader>().Select(c => c.Text));
        Assert.Equal("Up", control.BtnUp.Text);
        Assert.Equal("Down", control.BtnDown.Text);
    }

    [Fact]
    public void UpAndDownMoveTheSelectedRowWithItsSelection()
    {
        // With nothing selected, Up changes nothing.
        control.BtnUp.PerformClick();
        Assert.Equal(new[] { "id", "name", "amount" }, Names());
        control.LstMain.Items[1].Selected = true;
        // Row 1 moves to 0 and stays selected; Up at the top then leaves the order as it is.
        control.BtnUp.PerformClick();
        Assert.Equal(new[] { "name", "id", "amount" }, Names());
        Assert.Equal(0, Selected());
        control.BtnUp.PerformClick();
        Assert.Equal(new[] { "name", "id", "amount" }, Names());
        // Two Downs carry name from index 0 to the bottom, its subitems moving with it.
        control.BtnDown.PerformClick();
        control.BtnDown.PerformClick();
        Assert.Equal(new[] { "id", "amount", "name" }, Names());
        Assert.Equal(new[] { "name", "Name", "", "" }, control.LstMain.Items[2].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(i => i.Text));
        // Down at the bottom keeps the row at index 2, still selected.
        control.BtnDown.PerformClick();
        Assert.Equal(2, Selected());
    }

    [Fact]
    public void DoubleClickOpensTheDialogFilledFromTheRow()
    {
        EditRow(2, d =>
        {
            Assert.Equal(new[] { "amount", "Amount", "sum", "Total" }, new[] { d.TxtColName.Text, d.TxtShowName.Text, d.CmbExp.Text, d.TxtTotleName.Text });
            // The total name box and its label show for a row with an expression and hide for the
            // name row, whose expression is empty.
            Assert.True(d.TxtTotleName.Visible && d.LblPrompt.Visible);
            d.Close();
        });
        EditRow(1, d =>
        {
            Assert.False(d.TxtTotleName.Visible || d.LblPrompt.Visible);
            d.Close();
        });
    }

    [Fact]
    public void OkStoresTheEditsAndCancelLeavesTheRow()
    {
        EditRow(2, d =>
        {
            d.TxtShowName.Text = "Sum";
            d.CmbExp.Text = "count";
            d.TxtTotleName.Text = "All";
            d.BtnOK.PerformClick();
        });
        Assert.Equal(new[] { "amount", "Sum", "count", "All" }, control.LstMain.Items[2].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(i => i.Text));
        // After Cancel the row's text stays "amount" even though the box was edited.
        EditRow(2, d =>
        {
            d.TxtColName.Text = "changed";
            d.BtnCancel.PerformClick();
        });
        Assert.Equal("amount", control.LstMain.Items[2].Text);
    }
}
