/*
 * Extends the Windows Forms DataGrid so that arrow, Enter, Tab and scroll input can be steered
 * between grid cells and per-column ListBox pop-ups. The pop-ups are kept in HshList, keyed by
 * column number as a string. ProcessCmdKey reads ListShow, which marks the current column's list
 * as below the cell (1), above it (-1) or absent (0). Depending on that, it moves the list
 * selection, hands focus back to the grid, or rewrites the key by injecting another one through
 * KB.Send. SetNextCell, SetPrevCell, ControlUp and ControlDown let outside code make the same
 * moves, and GridHScrolled turns some small scroll steps into large ones.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Data;

namespace WjDataGrid
{
	public class WjDataGrid : System.Windows.Forms.DataGrid
	{
		/// <summary>
		/// Holds the last horizontal move: 1 for Right or Tab, -1 for Left or Shift+Tab. Up, Down,
		/// unlisted keys, SetNextCell and SetPrevCell reset it to 0. Enter, Delete and the Shift or
		/// Ctrl list keys leave it unchanged.
		/// </summary>
		public int LeftOrRight;
		/// <summary>
		/// Each value is cast to ListBox and looked up by CurrentCell.ColumnNumber.ToString(), so
		/// while ListShow is nonzero the current column must have an entry here.
		/// </summary>
		public Hashtable HshList;
		public int ListShow;
		/// <summary>
		/// When true, stepping past the end of a list toward the grid clears the list selection and
		/// refocuses the grid. When false, the key is still consumed and the list keeps focus.
		/// </summary>
		public bool ListGotoCell;
		/// <summary>
		/// GridHScrolled records the scroll value here when it passes a small step through
		/// unchanged. It then compares this value with the current one to decide whether to enlarge
		/// the next small step.
		/// </summary>
		public int HScrollPos;
		public bool OnlySelect;
		/// <summary>
		/// A value of 1 makes Enter act as Down; any other value, including the default 0, makes it
		/// act as Right.
		/// </summary>
		public int KeyEnterMode;
		/// <summary>
		/// This is filled from TableStyles[0] on the first Right key and is not refreshed
		/// afterwards.
		/// </summary>
		private GridColumnStylesCollection GridColStyles;
		
		public WjDataGrid() : base()
		{
			this.GotFocus += new EventHandler(WjDataGrid_GotFocus);
			//This call is required by the Windows Form Designer
			InitializeComponent();
			
			HshList = new Hashtable();
            LeftOrRight = 0;
            ListShow = 0;
            ListGotoCell = false;
            HScrollPos = 0;
            OnlySelect = false;
        }
		
		
		//Control overrides dispose to clean up the component list.
		protected override void Dispose(bool disposing)
		{
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
		}
		
		//Required by the Windows Form Designer
		private System.ComponentModel.IContainer components;
		
		//NOTE: The following procedure is required by the Windows Form Designer
		//It can be modified using the Windows Form Designer.  
		//Do not modify it using the code editor.
		[System.Diagnostics.DebuggerStepThrough()] private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}
		/// <summary>
		/// Only key-down messages are examined. Returning true swallows the key, while break passes
		/// it on to the base DataGrid handling.
		/// </summary>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			const int WM_KEYDOWN = 0x100;
			const int WM_SYSKEYDOWN = 0x104;
			if (msg.Msg == WM_KEYDOWN || msg.Msg == WM_SYSKEYDOWN)
			{
				switch (keyData)
				{
					case Keys.Down:
						LeftOrRight = 0;
						// With the list below the cell, the first Down only focuses the list.
						// Later presses advance the selection and stop at the last item.
						if (ListShow == 1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Visible)
						{
							ListBox lstTmp = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
							if (! lstTmp.Focused)
								lstTmp.Focus();
							else
							{
								if (lstTmp.SelectedIndex < (lstTmp.Items.Count - 1))
								{
									++lstTmp.SelectedIndex;
								}
							}
							return true;
						}
						else if (ListShow == -1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
						{
							// Here the list sits above the cell, so Down moves back toward the
							// grid. At the last item, ListGotoCell decides whether focus returns
							// to the grid.
							ListBox lstHash = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
							if (lstHash.SelectedIndex < (lstHash.Items.Count - 1))
							{
								++lstHash.SelectedIndex;
							}
							else
							{
								if (ListGotoCell)
								{
									lstHash.SelectedIndex = -1;
									this.Focus();
								}
							}
							return true;
						}
						break;
					case Keys.Up:
						LeftOrRight = 0;
						// This mirrors Down: a list above the cell is entered with Up. Up at index
						// 0, or at -1 with nothing selected, sets the index to 0.
						if (ListShow == -1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Visible)
						{
							ListBox lstTmp = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
							if (! lstTmp.Focused)
								lstTmp.Focus();
							else if (lstTmp.SelectedIndex > 0)
							{
								--lstTmp.SelectedIndex;
							}
							else
							{
								lstTmp.SelectedIndex = 0;
							}
							return true;
						}
						else if (ListShow == 1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
						{
							// With the list below the cell, Up at the first item leaves the list
							// only when ListGotoCell is set.
							ListBox lstHash = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
							if (lstHash.SelectedIndex > 0)
							{
								--lstHash.SelectedIndex;
							}
							else
							{
								if (ListGotoCell)
								{
									lstHash.SelectedIndex = -1;
									this.Focus();
								}
							}
							return true;
						}
						break;
					case Keys.Right:
						LeftOrRight = 1;
						if (GridColStyles == null)
							GridColStyles = this.TableStyles[0].GridColumnStyles;
						// Right on the last column is consumed so the cell does not move; with 5
						// column styles, column 4 blocks Right.
						if (CurrentCell.ColumnNumber >= (GridColStyles.Count - 1))
						{
							return true;
						}
						break;
					case Keys.Left:
						LeftOrRight = -1;
						// Left at column 0 is consumed the same way.
						if (CurrentCell.ColumnNumber <= 0)
						{
							return true;
						}
						break;
					case Keys.Return:
						
						// Enter inside a focused list sends a synthesized F16 in place of Enter;
						// the key handling for the list must react to that key.
						if (ListShow != 0 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
						{
							// The F16 keystroke is injected and the original Enter is swallowed.
							KB.Send((byte) Keys.F16);
							return true;
						}
						
						// Otherwise Enter is replaced by an injected Down or Right keystroke, and
						// Enter itself is swallowed.
						if (KeyEnterMode == 1)
						{
							KB.Send((byte) Keys.Down);
						}
						else
						{
							KB.Send((byte) Keys.Right);
						}
						return true;
					// Shift+Up in a list that opens below the cell, and Shift+Down in one that opens
					// above it, send F2.
					case Keys.Shift | Keys.Up:
						if (ListShow != 0)
						{
							if (ListShow == 1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
							{
								KB.Send((byte) Keys.F2);
								return true;
							}
							else
							{
								// Outside the matching focused list, Shift+Up and Shift+Down
								// unselect the current row while any list exists, and the key
								// still goes on to the base grid.
								UnSelect(CurrentRowIndex);
							}
						}
						break;
					case Keys.Shift | Keys.Down:
						if (ListShow != 0)
						{
							if (ListShow == -1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
							{
								KB.Send((byte) Keys.F2);
								return true;
							}
							else
							{
								UnSelect(CurrentRowIndex);
							}
						}
						break;
					// Ctrl+0 hides the focused list and clears ListShow.
					case Keys.Control | Keys.D0:
						if (ListShow != 0)
						{
							// Only a focused list is hidden; when the grid has focus the key
							// passes through unchanged.
							if (((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
							{
								((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Visible = false;
								ListShow = 0;
							}
						}
						break;
					case Keys.Tab:
						LeftOrRight = 1;
						break;
					// Shift+Tab counts as a leftward move.
					case Keys.Shift | Keys.Tab:
						LeftOrRight = -1;
						break;
					case Keys.Delete:
						// Delete unselects the current row and is then still handled by the base
						// grid.
						UnSelect(CurrentRowIndex);
						break;
					default:
						LeftOrRight = 0;
						break;
				}
			}
			
			return base.ProcessCmdKey(ref msg, keyData);
		}
		
		/// <summary>
		/// Moves to the next column in the same row whose style width is nonzero, so zero-width
		/// columns are skipped. With widths 50, 0, 0, 40 and the cursor in column 0, it lands on
		/// column 3; past the last visible column it stays put. DataSource must be a DataView, and
		/// TableStyles must hold a style named after its table.
		/// </summary>
		public void SetNextCell()
		{
			int i;
			int intCol = CurrentCell.ColumnNumber;
			string strTableName = ((System.Data.DataView) this.DataSource).Table.TableName;
            var col = this.TableStyles[strTableName].GridColumnStyles;
			int intGridColCount = col.Count;
			
			for (i = intCol + 1; i <= intGridColCount - 1; i++)
			{
				DataGridColumnStyle g = col[i];
				if (g.Width > 0)
				{
                    CurrentCell = new DataGridCell(CurrentRowIndex, i);
					break;
				}
			}
			// LeftOrRight is cleared and focus returns to the grid even when no later visible
			// column was found.
			LeftOrRight = 0;
			this.Focus();
		}
		
		public void SetPrevCell()
		{
			int i;
			int intCol = CurrentCell.ColumnNumber;
			// At column 0 the method returns at once, leaving LeftOrRight and focus untouched.
			if (intCol == 0)
				return;
			string strTableName = ((System.Data.DataView) this.DataSource).Table.TableName;
            var col = this.TableStyles[strTableName].GridColumnStyles;
			int intGridColCount = col.Count;
			
			for (i = intCol - 1; i >= 0; i--)
			{
				DataGridColumnStyle g = col[i];
				if (g.Width > 0)
				{
					CurrentCell = new DataGridCell(CurrentRowIndex, i);
					break;
				}
			}
			LeftOrRight = 0;
			this.Focus();
		}
		
		/// <summary>
		/// Performs an Up move for the lists from code and returns a boxed true when a list took
		/// the move, or null otherwise. Unlike the Up key, it focuses the list above the cell and
		/// steps up in the same call. At index 0 of the list below the cell, it refocuses the grid
		/// without clearing the selection or checking ListGotoCell.
		/// </summary>
		public object ControlUp()
		{
			
			object blnOK = null;
			if (ListShow == -1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Visible)
			{
				ListBox lstTmp = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
				if (! lstTmp.Focused)
					lstTmp.Focus();
				if (lstTmp.SelectedIndex > 0)
				{
					--lstTmp.SelectedIndex;
				}
				blnOK = true;
			}
			else if (ListShow == 1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
			{
				ListBox lstHash = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
				if (lstHash.SelectedIndex > 0)
				{
					--lstHash.SelectedIndex;
				}
				else
				{
					this.Focus();
				}
				blnOK = true;
			}
			return blnOK;
		}
		
		/// <summary>
		/// Mirrors ControlUp for Down. It focuses the list below the cell and advances in one call.
		/// At the last item of the list above the cell, it refocuses the grid regardless of
		/// ListGotoCell.
		/// </summary>
		public object ControlDown()
		{
			object blnOK = null;
			if (ListShow == 1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Visible)
			{
				ListBox lstTmp = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
				if (! lstTmp.Focused)
					lstTmp.Focus();
				if (lstTmp.SelectedIndex < (lstTmp.Items.Count - 1))
				{
					++lstTmp.SelectedIndex;
				}
				blnOK = true;
			}
			else if (ListShow == -1 && ((ListBox) HshList[(CurrentCell.ColumnNumber.ToString())]).Focused)
			{
				ListBox lstHash = (ListBox) HshList[(CurrentCell.ColumnNumber.ToString())];
				if (lstHash.SelectedIndex < (lstHash.Items.Count - 1))
				{
					++lstHash.SelectedIndex;
				}
				else
				{
					this.Focus();
				}
				blnOK = true;
			}
			return blnOK;
		}
		
		private void WjDataGrid_GotFocus(object sender, EventArgs e)
		{
		}
		
		public object GetGridColCount()
		{
			// Uses the table style named after the DataView's table, which can differ from the
			// TableStyles[0] styles cached for the Right key. The count is returned boxed as
			// object.
			string strTableName = ((System.Data.DataView) this.DataSource).Table.TableName;
			return this.TableStyles[strTableName].GridColumnStyles.Count;
		}
		
		
		/// <summary>
		/// Enlarges small horizontal scroll steps. At position 0, a small step right becomes a
		/// large increment with value 80. Elsewhere, a small step is enlarged only when HScrollPos
		/// already equals the scroll bar value; otherwise the value is recorded and the original
		/// step runs.
		/// </summary>
		protected override void GridHScrolled(object sender, ScrollEventArgs se)
		{
			const int SCRN_WIDTH = 80;
			ScrollEventArgs sea;
            if (((ScrollBar)sender).Value == 0)
            {
                // min
                if (se.Type == ScrollEventType.SmallIncrement)
                {
                    sea = new ScrollEventArgs(ScrollEventType.LargeIncrement, SCRN_WIDTH);
                    base.GridHScrolled(sender, sea);
                    return;
                }
            }
            else if (((ScrollBar)sender).Value == ((ScrollBar)sender).Maximum)
            {
                // max
                if (se.Type == ScrollEventType.SmallDecrement)
                {
                    // At the maximum only a small step left is considered, so small increments
                    // there pass through unchanged.
                    if (HScrollPos == HorizScrollBar.Value)
                    {
                        sea = new ScrollEventArgs(ScrollEventType.LargeDecrement, (se.NewValue - SCRN_WIDTH));
                        base.GridHScrolled(sender, sea);
                        return;
                    }
                    else HScrollPos = HorizScrollBar.Value;
                }
            }
            // no min, max
            else
            {
                if (se.Type == ScrollEventType.SmallDecrement)
                {
                    if (HScrollPos == HorizScrollBar.Value)
                    {
                        // A SmallDecrement with NewValue 190 becomes a LargeDecrement to 190 - 80
                        // = 110.
                        sea = new ScrollEventArgs(ScrollEventType.LargeDecrement, (se.NewValue - SCRN_WIDTH));
                        base.GridHScrolled(sender, sea);
                        return;
                    }
                    else HScrollPos = HorizScrollBar.Value;
                }
                else if (se.Type == ScrollEventType.SmallIncrement)
                {
                    if (HScrollPos == HorizScrollBar.Value)
                    {
                        // A small step right keeps its own NewValue; only its type changes to
                        // LargeIncrement.
                        sea = new ScrollEventArgs(ScrollEventType.LargeIncrement, se.NewValue);
                        base.GridHScrolled(sender, sea);
                        return;
                    }
                    else HScrollPos = HorizScrollBar.Value;
                }
            }
			// Every case not returned above, including small steps that only updated HScrollPos,
			// reaches the base handler with the original arguments.
			base.GridHScrolled(sender, se);
        }
	}
}
