/*
 * Wraps one button that fills the control: a click opens the file at PstrPathToFileToEdit, and
 * holding the left button while moving past the system drag threshold starts a file drag instead.
 * MouseDown records where the press happened and each MouseMove measures against it, so a small
 * jitter still counts as a click. The path, the button text and the tooltip are set from outside
 * through properties, and nothing is checked until a click or drag happens.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace ConfigProg.Controls
{
    /// <summary>
    /// A button for a text file: a click opens the file in its editor, dragging the button drops
    /// the file onto another window (an editor of the user's choice).
    /// </summary>
    public class uctlDragButton : UserControl
    {
        private readonly Button cmdEdit = new Button();
        private readonly ToolTip toolTip = new ToolTip();
        /// <summary>
        /// Where the last mouse press landed, in button coordinates; the drag threshold is measured
        /// from here.
        /// </summary>
        private System.Drawing.Point mDragStart;

        public uctlDragButton()
        {
            cmdEdit.Dock = DockStyle.Fill;
            cmdEdit.Click += cmdEdit_Click;
            cmdEdit.MouseDown += (s, e) => mDragStart = e.Location;
            cmdEdit.MouseMove += cmdEdit_MouseMove;
            Controls.Add(cmdEdit);
        }

        public string PstrButtonText
        {
            get { return cmdEdit.Text; }
            set { cmdEdit.Text = value; }
        }

        public string PstrToolTip
        {
            get { return toolTip.GetToolTip(cmdEdit); }
            set { toolTip.SetToolTip(cmdEdit, value); }
        }

        public string PstrPathToFileToEdit { get; set; }

        /// <summary>Opens the file with the text editor (notepad) whatever its extension.</summary>
        public bool PfAlwaysUseTxtAssociation { get; set; }

        private void cmdEdit_Click(object sender, EventArgs e)
        {
            try
            {
                // With the flag set, the path is passed to notepad inside quotes so that spaces in
                // it survive; otherwise the shell opens it with the program its extension is
                // associated with.
                if (PfAlwaysUseTxtAssociation)
                    Process.Start("notepad.exe", "\"" + PstrPathToFileToEdit + "\"");
                else
                    Process.Start(PstrPathToFileToEdit);
            }
            catch (Exception ex)
            {
                // A failure to start, such as a missing file, becomes an error box captioned with
                // the button text instead of an exception.
                MessageBox.Show(FindForm(), ex.Message, PstrButtonText, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void cmdEdit_MouseMove(object sender, MouseEventArgs e)
        {
            // Example: if the drag size were 4x4, a press at (10,10) and a move to (15,11) starts
            // the drag because 5 > 4. An empty path never starts one.
            if (e.Button == MouseButtons.Left && !string.IsNullOrEmpty(PstrPathToFileToEdit)
                && (Math.Abs(e.X - mDragStart.X) > SystemInformation.DragSize.Width || Math.Abs(e.Y - mDragStart.Y) > SystemInformation.DragSize.Height))
                cmdEdit.DoDragDrop(new DataObject(DataFormats.FileDrop, new[] { PstrPathToFileToEdit }), DragDropEffects.Copy);
        }
    }
}
