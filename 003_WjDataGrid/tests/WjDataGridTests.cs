/*
 * Drives a WjDataGrid on a shown form through key presses, direct method calls and scroll events,
 * checking cell moves, the skip over a zero-width column, the pick list's focus handoff and the
 * rewriting of scroll steps. Each test builds a fresh form and grid with six columns (column 2
 * zero wide), three rows and a two-item list registered under "1". Keys go either straight into
 * ProcessCmdKey through the Grid subclass or, where the real message path matters, as keyboard
 * input sent from inside a running message loop by Run. Pump lets queued messages settle between
 * steps, for a bounded number of rounds.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Threading;
using Timer = System.Windows.Forms.Timer;
using System.Windows.Forms;
using Xunit;
using WjDataGrid;

public class WjDataGridTests : IDisposable
{
    // Opens ProcessCmdKey and GridHScrolled to the tests, as a form's keys and scroll bar reach them.
    class Grid : WjDataGrid.WjDataGrid
    {
        public bool Key(Keys keys)
        {
            // Builds a WM_KEYDOWN message (0x100) for the grid's own handle, so ProcessCmdKey sees
            // the key as it would from the message loop; its return value tells whether the grid
            // took the key.
            var msg = Message.Create(Handle, 0x100, (IntPtr)keys, IntPtr.Zero);
            return ProcessCmdKey(ref msg, keys);
        }

        public ScrollBar HBar => HorizScrollBar;

        /// <summary>
        /// Hands the event straight to the grid's horizontal-scroll handler with the given type and
        /// target value, as if the bar itself had raised it.
        /// </summary>
        public void Scroll(ScrollEventType type, int newValue) => GridHScrolled(HorizScrollBar, new ScrollEventArgs(type, newValue));
    }

    readonly Form form = new Form { StartPosition = FormStartPosition.Manual, Location = Point.Empty, Size = new Size(400, 300) };
    readonly Grid grid = new Grid { Location = Point.Empty, Size = new Size(250, 200) };
    readonly ListBox list = new ListBox { Location = new Point(130, 40), Size = new Size(110, 100) };

    public WjDataGridTests()
    {
        var table = new DataTable("items");
        var style = new DataGridTableStyle { MappingName = "items" };
        grid.TableStyles.Add(style);
        for (int c = 0; c < 6; c++)
        {
            table.Columns.Add("c" + c);
            // Column c2 gets width 0 so the navigation tests can check that it is skipped; the
            // others are 50 wide, which together with the row headers do not fit into the
            // 250-pixel grid.
            style.GridColumnStyles.Add(new DataGridTextBoxColumn { MappingName = "c" + c, Width = c == 2 ? 0 : 50 });
        }
        for (int r = 0; r < 3; r++)
            table.Rows.Add("a", "b", "c", "d", "e", "f");
        grid.DataSource = new DataView(table);
        list.Items.AddRange(new object[] { "one", "two" });
        list.Visible = false;
        // The list is registered under the column number as text, "1", which is the column
        // ShowList puts the current cell in by default; it is also a child of the grid.
        grid.HshList["1"] = list;
        grid.Controls.Add(list);
        form.Controls.Add(grid);
        form.Show();
        Pump(() => false, 5);
        // Moves the pointer to screen point 100,100 through an external process before the form is
        // activated and the grid is focused; the pumps around this let the show and activation
        // messages settle.
        Process.Start("xdotool", "mousemove 100 100").WaitForExit();
        form.Activate();
        grid.Focus();
        Pump(() => false, 5);
    }

    public void Dispose() => form.Dispose();

    static void Pump(Func<bool> done, int rounds = 100)
    {
        // Stops as soon as done returns true, otherwise after the given number of rounds of about
        // 20 ms each; callers assert afterwards, so a timeout shows up as a failed assertion and
        // not as a hang.
        for (int i = 0; i < rounds && !done(); i++)
        {
            Application.DoEvents();
            Thread.Sleep(20);
        }
    }

    /// <summary>
    /// Puts the current cell at row 0 of the given column, sets ListShow to the list's direction (1
    /// below the cell, -1 above it, as the tests use them) and shows the list.
    /// </summary>
    void ShowList(int listShow, int column = 1)
    {
        grid.CurrentCell = new DataGridCell(0, column);
        grid.ListShow = listShow;
        list.Visible = true;
    }

    // Runs the steps from the form's message loop, where keys pass ProcessCmdKey, one a tick.
    void Run(params Action[] steps)
    {
        var queue = new Queue<Action>(steps);
        var timer = new Timer { Interval = 300 };
        // Each tick runs one queued step, 300 ms apart, and once the queue is empty it closes the
        // form, which ends Application.Run; so Run returns only after every step has run.
        timer.Tick += (s, e) => { if (queue.Count > 0) queue.Dequeue()(); else form.Close(); };
        timer.Start();
        Application.Run(form);
        timer.Dispose();
    }

    [Fact]
    public void EnterMovesDownOrRight()
    {
        // KeyEnterMode 1 sends Enter down a row and 0 sends it right a column; KB.Send(13) sends
        // the Enter virtual key so it travels the real message path into the grid.
        Run(() => { grid.KeyEnterMode = 1; KB.Send(13); },
            () => Assert.Equal(new DataGridCell(1, 0), grid.CurrentCell),
            () => { grid.KeyEnterMode = 0; KB.Send(13); },
            () => Assert.Equal(new DataGridCell(1, 1), grid.CurrentCell));
    }

    [Fact]
    public void EdgesSwallowRightAndLeftAndKeysSetTheDirection()
    {
        // At column 0 Left has nowhere to go, yet the grid reports the key as handled and records
        // -1; Right at the last column, 5, does the same and records 1.
        Assert.True(grid.Key(Keys.Left));
        Assert.Equal(-1, grid.LeftOrRight);
        grid.CurrentCell = new DataGridCell(0, 5);
        Assert.True(grid.Key(Keys.Right));
        Assert.Equal(1, grid.LeftOrRight);
        // Tab sets the direction to 1, Shift+Tab to -1, and any other key, such as A, resets it to
        // 0.
        var direction = new Dictionary<Keys, int> { { Keys.Tab, 1 }, { Keys.Shift | Keys.Tab, -1 }, { Keys.A, 0 } };
        foreach (var pair in direction)
        {
            grid.Key(pair.Key);
            Assert.Equal(pair.Value, grid.LeftOrRight);
        }
    }

    [Fact]
    public void ArrowsEnterMoveThroughAndLeaveTheList()
    {
        ShowList(1);
        // With ListShow 1, Down moves focus into the list; further Downs step the selection and
        // stop at the last item, index 1 of two.
        Assert.True(grid.Key(Keys.Down));
        Pump(() => list.Focused);
        Assert.True(list.Focused);
        grid.Key(Keys.Down);
        grid.Key(Keys.Down);
        grid.Key(Keys.Down);
        Assert.Equal(1, list.SelectedIndex);
        // With ListGotoCell still false, Up at the top item keeps focus in the list.
        grid.Key(Keys.Up);
        grid.Key(Keys.Up);
        Assert.True(list.Focused);
        grid.ListGotoCell = true;
        // Only once ListGotoCell is true does Up at the top item hand focus back to the grid,
        // clearing the list's selection.
        Assert.True(grid.Key(Keys.Up));
        Pump(() => !list.Focused);
        Assert.Equal(-1, list.SelectedIndex);
        Assert.True(grid.ContainsFocus && !list.Focused);
        // A list above the cell: Up enters it and Down at its end leaves it. The grid comes from
        // another cell, so that it edits the cell again, as after a user's move.
        grid.CurrentCell = new DataGridCell(1, 1);
        ShowList(-1);
        grid.Key(Keys.Up);
        Pump(() => list.Focused);
        grid.Key(Keys.Up);
        Assert.Equal(0, list.SelectedIndex);
        // With two items, the first Down reaches index 1 and the second goes past the end and
        // returns focus to the grid.
        grid.Key(Keys.Down);
        grid.Key(Keys.Down);
        Pump(() => !list.Focused);
        Assert.True(grid.ContainsFocus && !list.Focused);
    }

    [Fact]
    public void KeysInAFocusedListSendKeysOrHideIt()
    {
        var keys = new List<Keys>();
        list.KeyDown += (s, e) => keys.Add(e.KeyCode);
        ShowList(1);
        grid.Key(Keys.Down);
        Pump(() => list.Focused);
        // A real Enter in the list reaches the list as F16, for the host to take the item.
        Run(() => KB.Send(13), () => Assert.Equal(Keys.F16, Assert.Single(keys)), () =>
        {
            // The grid takes Shift+Up while the list has focus, and the current cell stays at row
            // 0, column 1; Ctrl+0 then hides the list and resets ListShow to 0.
            Assert.True(grid.Key(Keys.Shift | Keys.Up));
            Assert.Equal(new DataGridCell(0, 1), grid.CurrentCell);
            grid.Key(Keys.Control | Keys.D0);
            Assert.False(list.Visible);
            Assert.Equal(0, grid.ListShow);
        });
    }

    [Fact]
    public void DeleteAndShiftArrowsUnselectTheRow()
    {
        // Delete on a selected row, and Shift+Up while a list above the cell shows, both leave row
        // 0 unselected.
        grid.Select(0);
        grid.Key(Keys.Delete);
        Assert.False(grid.IsSelected(0));
        ShowList(-1);
        grid.Select(0);
        grid.Key(Keys.Shift | Keys.Up);
        Assert.False(grid.IsSelected(0));
    }

    [Fact]
    public void NextAndPreviousCellSkipZeroWidthColumns()
    {
        grid.CurrentCell = new DataGridCell(0, 1);
        // From column 1 the next cell skips the zero-width column 2 and lands on 3, and the
        // previous cell from 3 returns to 1; at the last column, 5, the next cell stays put.
        grid.SetNextCell();
        Assert.Equal(3, grid.CurrentCell.ColumnNumber);
        grid.SetPrevCell();
        Assert.Equal(1, grid.CurrentCell.ColumnNumber);
        grid.CurrentCell = new DataGridCell(0, 5);
        grid.SetNextCell();
        Assert.Equal(5, grid.CurrentCell.ColumnNumber);
    }

    [Fact]
    public void ControlUpAndDownAnswerTrueOnlyWhenAListTakesTheKey()
    {
        // ControlDown returns null while no list shows; with ListShow 1 it returns true, focuses
        // the list and selects item 0, ControlUp then hands focus back, and a further ControlUp
        // returns null.
        Assert.Null(grid.ControlDown());
        ShowList(1);
        Assert.Equal(true, grid.ControlDown());
        Pump(() => list.Focused);
        Assert.Equal(0, list.SelectedIndex);
        Assert.Equal(true, grid.ControlUp());
        Pump(() => !list.Focused);
        Assert.True(grid.ContainsFocus && !list.Focused);
        Assert.Null(grid.ControlUp());
    }

    [Fact]
    public void CountsTheColumnsOfTheTableStyle()
    {
        // All six column styles count, the zero-width one included.
        Assert.Equal(6, grid.GetGridColCount());
    }

    [Fact]
    public void SmallScrollStepsBecomeLargeOnes()
    {
        // At the left edge a small step right goes a whole screen. Focus is outside the grid: on
        // Mono a scroll ends the grid's edit, and the layout that follows puts the bar back.
        var box = new TextBox();
        form.Controls.Add(box);
        box.Focus();
        grid.Scroll(ScrollEventType.SmallIncrement, 5);
        Assert.Equal(1, grid.FirstVisibleColumn);
        // In the middle a small step left is taken once, then becomes a screen step back.
        grid.HBar.Value = 100;
        grid.Scroll(ScrollEventType.SmallDecrement, 160);
        Assert.Equal(4, grid.FirstVisibleColumn);
        // Repeating the same event with the same value of 160 ends at column 1.
        grid.Scroll(ScrollEventType.SmallDecrement, 160);
        Assert.Equal(1, grid.FirstVisibleColumn);
    }

    [Fact]
    public void SendPressesKeysInOrderAndReleasesThemInReverse()
    {
        var box = new TextBox();
        var seen = new List<string>();
        box.KeyDown += (s, e) => seen.Add("+" + e.KeyCode);
        box.KeyUp += (s, e) => seen.Add("-" + e.KeyCode);
        form.Controls.Add(box);
        box.Focus();
        // Each Send presses its codes in order and releases them in reverse, so Send(38, 39) gives
        // +Up +Right -Right -Up; 37 to 40 are the Left, Up, Right and Down keys.
        KB.Send(37);
        KB.Send(38, 39);
        KB.Send(37, 38, 40);
        // CaptureForm adds a PrintScreen press and release, the last two of the 14 events Pump
        // waits for.
        KB.CaptureForm();
        Pump(() => seen.Count >= 14);
        Assert.Equal(new[] { "+Left", "-Left", "+Up", "+Right", "-Right", "-Up", "+Left", "+Up", "+Down", "-Down", "-Up", "-Left", "+PrintScreen", "-PrintScreen" }, seen);
        Assert.Equal(Environment.OSVersion.Version.Major, KB.GetOsMajorVersion());
    }
}
