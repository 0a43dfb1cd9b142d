/*
 * Provides a user control with a four-column details list. The user can reorder rows with up and
 * down buttons and open an editing dialog for a row by double-clicking it. InitializeComponent
 * builds the child controls and assigns them through the properties below. Those property setters
 * move the Click or DoubleClick handlers from the old control to the new one. The move handlers do
 * not relocate ListViewItem objects: they swap the text of each sub-item between the selected row
 * and its neighbour and then shift the selection, so the row objects themselves stay in place.
 */
namespace ListViewUpDown
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;

    public class ListViewUpDown : UserControl
    {
        public ListViewUpDown()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Disposes the designer container only on an explicit dispose, then lets the base class
        /// release the window and its child controls.
        /// </summary>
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

        /// <summary>
        /// These setters are marked synchronized, so each assignment to a control property locks on
        /// the control instance.
        /// </summary>
        internal virtual ColumnHeader ColumnHeader1
        {
            get => _ColumnHeader1;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set => _ColumnHeader1 = value;
        }

        internal virtual ColumnHeader ColumnHeader3
        {
            get => _ColumnHeader3;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set => _ColumnHeader3 = value;
        }

        internal virtual ColumnHeader ColumnHeader4
        {
            get => _ColumnHeader4;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set => _ColumnHeader4 = value;
        }

        internal virtual ColumnHeader ColumnHeader2
        {
            get => _ColumnHeader2;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set => _ColumnHeader2 = value;
        }

        /// <summary>
        /// Reassigning the button unhooks BtnDown_Click from the previous button before hooking it
        /// to the new one, so a replaced button stops moving rows and the handler is not attached
        /// twice to the same button. Assigning null only unhooks.
        /// </summary>
        public virtual Button BtnDown
        {
            get => _BtnDown;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = new EventHandler(BtnDown_Click);
                Button btnDown = _BtnDown;
                if (btnDown != null)
                {
                    btnDown.Click -= handler;
                }
                _BtnDown = value;
                btnDown = _BtnDown;
                if (btnDown != null)
                {
                    btnDown.Click += handler;
                }
            }
        }

        /// <summary>
        /// Same detach-then-attach pattern as BtnDown, wiring BtnUp_Click.
        /// </summary>
        public virtual Button BtnUp
        {
            get => _BtnUp;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = new EventHandler(BtnUp_Click);
                Button btnUp = _BtnUp;
                if (btnUp != null)
                {
                    btnUp.Click -= handler;
                }
                _BtnUp = value;
                btnUp = _BtnUp;
                if (btnUp != null)
                {
                    btnUp.Click += handler;
                }
            }
        }

        /// <summary>
        /// Same pattern for the list's DoubleClick, which opens the editing dialog.
        /// </summary>
        public virtual ListView LstMain
        {
            get => _LstMain;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = new EventHandler(LstMain_DoubleClick);
                ListView lstMain = _LstMain;
                if (lstMain != null)
                {
                    lstMain.DoubleClick -= handler;
                }
                _LstMain = value;
                lstMain = _LstMain;
                if (lstMain != null)
                {
                    lstMain.DoubleClick += handler;
                }
            }
        }

        /// <summary>
        /// Controls are assigned through the properties so their setters wire the event handlers.
        /// Captions, sizes and positions come from the resource file through ApplyResources, and
        /// MultiSelect is false, so the user can select only one row at a time.
        /// </summary>
        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(ListViewUpDown));
            this.LstMain = new ListView();
            this.ColumnHeader1 = new ColumnHeader();
            this.ColumnHeader2 = new ColumnHeader();
            this.ColumnHeader3 = new ColumnHeader();
            this.ColumnHeader4 = new ColumnHeader();
            this.BtnDown = new Button();
            this.BtnUp = new Button();
            base.SuspendLayout();
            this.LstMain.Columns.AddRange(new ColumnHeader[]
            {
                this.ColumnHeader1,
                this.ColumnHeader2,
                this.ColumnHeader3,
                this.ColumnHeader4
            });
            this.LstMain.FullRowSelect = true;
            this.LstMain.HideSelection = false;
            resources.ApplyResources(this.LstMain, "LstMain");
            this.LstMain.MultiSelect = false;
            this.LstMain.Name = "LstMain";
            this.LstMain.UseCompatibleStateImageBehavior = false;
            this.LstMain.View = View.Details;
            resources.ApplyResources(this.ColumnHeader1, "ColumnHeader1");
            resources.ApplyResources(this.ColumnHeader2, "ColumnHeader2");
            resources.ApplyResources(this.ColumnHeader3, "ColumnHeader3");
            resources.ApplyResources(this.ColumnHeader4, "ColumnHeader4");
            resources.ApplyResources(this.BtnDown, "BtnDown");
            this.BtnDown.Name = "BtnDown";
            resources.ApplyResources(this.BtnUp, "BtnUp");
            this.BtnUp.Name = "BtnUp";
            base.Controls.Add(this.BtnDown);
            base.Controls.Add(this.BtnUp);
            base.Controls.Add(this.LstMain);
            base.Name = "ListViewUpDown";
            resources.ApplyResources(this, "$this");
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Moves the selected row up one place by swapping texts. For example, with row 2 selected,
        /// row 1 takes row 2's texts, row 2 takes row 1's, and the selection moves to row 1.
        /// Nothing happens on an empty list, with no selection, or when the first selected row is
        /// already at the top.
        /// </summary>
        private void BtnUp_Click(object sender, EventArgs e)
        {
            if (LstMain.Items.Count < 1)
            {
                return;
            }
            ListView.SelectedIndexCollection selectedIndices = LstMain.SelectedIndices;
            if (selectedIndices == null)
            {
                return;
            }
            if (selectedIndices.Count < 1)
            {
                return;
            }
            if (selectedIndices[0] == 0)
            {
                return;
            }
            int lastSelected = selectedIndices.Count - 1;
            int index;
            for (int i = 0; i <= lastSelected; i++)
            {
                index = selectedIndices[i];
                int targetIndex = index - 1;
                // Both rows are cloned first because the assignments below overwrite the live
                // rows; the clones keep the original texts for the second half of the swap.
                ListViewItem itemToUp = (ListViewItem) LstMain.Items[index].Clone();
                ListViewItem itemToDown = (ListViewItem) LstMain.Items[targetIndex].Clone();
                // The count comes from the moving row, so the target row needs at least as many
                // sub-items. Only Text is exchanged; other item properties stay with their
                // position.
                int lastSubItem = itemToUp.SubItems.Count - 1;
                for (int j = 0; j <= lastSubItem; j++)
                {
                    LstMain.Items[targetIndex].SubItems[j].Text = itemToUp.SubItems[j].Text;
                    LstMain.Items[index].SubItems[j].Text = itemToDown.SubItems[j].Text;
                }
                // The selection follows the moved texts, so repeated clicks keep moving the same
                // entry.
                LstMain.Items[index].Selected = false;
                LstMain.Items[targetIndex].Selected = true;
            }
        }

        /// <summary>
        /// Mirror of BtnUp_Click: swaps with the row below, and returns when the first selected row
        /// is the last one. For example, in a five-row list, index 4 cannot move down.
        /// </summary>
        private void BtnDown_Click(object sender, EventArgs e)
        {
            if (LstMain.Items.Count < 1)
            {
                return;
            }
            ListView.SelectedIndexCollection selectedIndices = LstMain.SelectedIndices;
            if ((selectedIndices == null) | (selectedIndices.Count < 1))
            {
                return;
            }
            if (selectedIndices[0] == LstMain.Items.Count - 1)
            {
                return;
            }
            int lastSelected = selectedIndices.Count - 1;
            int index;
            for (int i = 0; i <= lastSelected; i++)
            {
                index = selectedIndices[i];
                int targetIndex = index + 1;
                ListViewItem itemToDown = (ListViewItem) LstMain.Items[index].Clone();
                ListViewItem itemToUp = (ListViewItem) LstMain.Items[targetIndex].Clone();
                int lastSubItem = itemToDown.SubItems.Count - 1;
                for (int j = 0; j <= lastSubItem; j++)
                {
                    LstMain.Items[targetIndex].SubItems[j].Text = itemToDown.SubItems[j].Text;
                    LstMain.Items[index].SubItems[j].Text = itemToUp.SubItems[j].Text;
                }
                LstMain.Items[index].Selected = false;
                LstMain.Items[targetIndex].Selected = true;
            }
        }

        /// <summary>
        /// Opens a modal dialog for the first selected row, filling it from sub-items 0 to 3, so
        /// every row needs at least four sub-items.
        /// </summary>
        private void LstMain_DoubleClick(object sender, EventArgs e)
        {
            if (LstMain.SelectedItems == null || LstMain.SelectedItems.Count < 1)
            {
                return;
            }
            ListViewItem lvi = LstMain.SelectedItems[0];
            dialog dialog = new dialog();
            dialog.TxtColName.Text = lvi.SubItems[0].Text;
            dialog.TxtShowName.Text = lvi.SubItems[1].Text;
            dialog.CmbExp.Text = lvi.SubItems[2].Text;
            // An empty total name hides the total-name box and its prompt instead of showing a
            // blank field.
            if (string.IsNullOrEmpty(lvi.SubItems[3].Text))
            {
                dialog.TxtTotleName.Visible = false;
                dialog.LblPrompt.Visible = false;
            }
            else
            {
                dialog.TxtTotleName.Text = lvi.SubItems[3].Text;
            }
            // The dialog receives the list itself, not only copies of the row's texts.
            dialog.LV = LstMain;
            dialog.ShowDialog();
            // ShowDialog blocks until the dialog closes. The dialog is disposed here because a
            // form shown modally is not disposed when it closes.
            dialog.Dispose();
        }

        /// <summary>
        /// Backing fields for the properties above; the control fields are written only through
        /// those setters, which keeps the event wiring consistent.
        /// </summary>
        private ColumnHeader _ColumnHeader1;
        private ColumnHeader _ColumnHeader3;
        private ColumnHeader _ColumnHeader4;
        private ColumnHeader _ColumnHeader2;
        private Button _BtnDown;
        private Button _BtnUp;
        private ListView _LstMain;
        /// <summary>
        /// Designer container that Dispose releases when it is not null.
        /// </summary>
        private IContainer components;
    }
}
