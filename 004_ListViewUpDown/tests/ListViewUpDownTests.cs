using System.Linq;
using System.Windows.Forms;
using Xunit;

public class ListViewUpDownTests
{
    [Fact]
    public void ShowsFourColumnsWithUpAndDownButtons()
    {
        using (var control = new ListViewUpDown.ListViewUpDown())
        {
            Assert.Equal(new[] { "Column name", "Display name", "Expression", "Total name" },
                control.LstMain.Columns.Cast<ColumnHeader>().Select(c => c.Text));
            Assert.Equal("Up", control.BtnUp.Text);
            Assert.Equal("Down", control.BtnDown.Text);
        }
    }
}
