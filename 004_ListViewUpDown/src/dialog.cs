/*
 * A fixed-size modal form edits the four subitems of the row selected in LV, laid out as four
 * label-and-box rows above OK and Cancel. LV must be set and have a selected row before OK is
 * pressed, since OK reads LV.SelectedItems[0]. Enter and Escape map to OK and Cancel through
 * AcceptButton and CancelButton.
 */
namespace ListViewUpDown
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Edits one row of the list: column name, display name, expression and total name.
    /// OK writes the boxes back into the selected row of LV; Cancel leaves it as it was.
    /// </summary>
    public class dialog : Form
    {
        public dialog()
        {
            InitializeComponent();
        }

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

        internal TextBox TxtColName;
        internal TextBox TxtShowName;
        internal ComboBox CmbExp;
        internal TextBox TxtTotleName;
        internal Label LblPrompt;
        internal Button BtnOK;
        internal Button BtnCancel;
        internal ListView LV;

        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.TxtColName = new TextBox();
            this.TxtShowName = new TextBox();
            this.CmbExp = new ComboBox();
            this.TxtTotleName = new TextBox();
            this.LblPrompt = new Label();
            this.BtnOK = new Button();
            this.BtnCancel = new Button();
            base.SuspendLayout();
            this.AddRow(new Label(), "Column name", this.TxtColName, 12);
            this.AddRow(new Label(), "Display name", this.TxtShowName, 42);
            this.AddRow(new Label(), "Expression", this.CmbExp, 72);
            this.AddRow(this.LblPrompt, "Total name", this.TxtTotleName, 102);
            this.BtnOK.Text = "OK";
            this.BtnOK.Location = new Point(116, 140);
            this.BtnOK.Click += new EventHandler(BtnOK_Click);
            this.BtnCancel.Text = "Cancel";
            this.BtnCancel.Location = new Point(200, 140);
            this.BtnCancel.DialogResult = DialogResult.Cancel;
            base.Controls.Add(this.BtnOK);
            base.Controls.Add(this.BtnCancel);
            base.AcceptButton = this.BtnOK;
            base.CancelButton = this.BtnCancel;
            base.ClientSize = new Size(290, 176);
            base.FormBorderStyle = FormBorderStyle.FixedDialog;
            base.StartPosition = FormStartPosition.CenterParent;
            base.Name = "dialog";
            base.ResumeLayout(false);
        }

        /// <summary>
        /// The label sits 3 pixels below the box's top so the two line up, at fixed x positions 12
        /// and 116; the callers space the rows 30 pixels apart (12, 42, 72, 102).
        /// </summary>
        private void AddRow(Label label, string text, Control box, int top)
        {
            label.Text = text;
            label.Location = new Point(12, top + 3);
            label.AutoSize = true;
            box.Location = new Point(116, top);
            box.Width = 160;
            base.Controls.Add(label);
            base.Controls.Add(box);
        }

        private void BtnOK_Click(object sender, EventArgs e)
        {
            // Throws when no row is selected; the row needs at least three subitems, and a fourth
            // when the total box shows.
            ListViewItem lvi = LV.SelectedItems[0];
            lvi.SubItems[0].Text = TxtColName.Text;
            lvi.SubItems[1].Text = TxtShowName.Text;
            lvi.SubItems[2].Text = CmbExp.Text;
            // A hidden total box leaves the row's fourth value unchanged.
            if (TxtTotleName.Visible)
            {
                lvi.SubItems[3].Text = TxtTotleName.Text;
            }
            // Setting DialogResult closes the modal dialog; Cancel needs no handler, as its
            // button's DialogResult does the same.
            base.DialogResult = DialogResult.OK;
        }

        private IContainer components;
    }
}
