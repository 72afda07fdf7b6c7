/*
 * Hooks a DataGridView at construction, and on a right click in its header row refills a checked
 * list with every column's header text and visibility, then shows the list in a popup at the
 * cursor. Ticking or unticking an item sets Visible on the column at the same index, which works
 * only because the list is rebuilt in column order each time it opens.
 */
using System.Windows.Forms;

namespace ConfigProg
{
    /// <summary>
    /// Right-click on a grid's column headers opens a list of its columns; unticking one hides it.
    /// </summary>
    public class DataGridViewColumnSelector
    {
        private readonly DataGridView mGrid;
        private readonly CheckedListBox mList = new CheckedListBox();
        private readonly ToolStripDropDown mPopup = new ToolStripDropDown();

        public int MaxHeight { get; set; }
        public int Width { get; set; }

        public DataGridViewColumnSelector(DataGridView grid)
        {
            mGrid = grid;
            mList.CheckOnClick = true;
            // ItemCheck fires before the state changes, so NewValue rather than the current state
            // gives the new visibility.
            mList.ItemCheck += (s, e) => mGrid.Columns[e.Index].Visible = e.NewValue == CheckState.Checked;
            mPopup.Items.Add(new ToolStripControlHost(mList) { Padding = Padding.Empty, Margin = Padding.Empty, AutoSize = false });
            mGrid.CellMouseClick += Grid_CellMouseClick;
        }

        private void Grid_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            // Header cells report row index -1, so clicks on data rows or with other buttons are
            // ignored.
            if (e.Button != MouseButtons.Right || e.RowIndex != -1)
                return;
            mList.Items.Clear();
            foreach (DataGridViewColumn col in mGrid.Columns)
                mList.Items.Add(col.HeaderText, col.Visible);
            // Leaves one item height of spare room, capped at MaxHeight: 5 columns of height 15
            // with MaxHeight 200 give 90 pixels. MaxHeight and Width stay 0 unless the caller sets
            // them.
            mList.Height = System.Math.Min(MaxHeight, (mList.Items.Count + 1) * mList.ItemHeight);
            mList.Width = Width;
            mPopup.Show(Cursor.Position);
        }
    }
}
