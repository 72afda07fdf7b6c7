/*
 * Text-box control with a unit label for entering a whole-number size. PValue reads the text back
 * as a number and writes numbers with space-grouped digits. Leaving the box reformats it the same
 * way. MCheckSizeLimits checks the value against a minimum and a maximum and builds an error
 * message. Every text change is forwarded to subscribers as Value_Changed.
 */
using System.Windows.Forms;
using System;
using System.ComponentModel;
using System.Drawing;
using GenUtilC;
using GenUtilB;
using TalneFen;
using ConfigProg.Properties;

namespace ConfigProg
{
    public class uctlSizelimit : UserControlBase
    {
        /// <summary>
        /// PIsValid compares ConvertValue's result against this value.
        /// </summary>
        const int INVALID = -1;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lbUnit;
        private System.Windows.Forms.TextBox txtValue;

        public event EventHandler Value_Changed;

        public uctlSizelimit()
        {
            InitializeComponent();

            // Restricts typing to numbers through the text box's window handle, so this runs after
            // InitializeComponent has created the box.
            CUtil.TextboxRestrictToNumbers(txtValue.Handle);
        }

        protected override Control SnapLineControl
        {
            get { return txtValue; }
        }

        public int PValue
        {
            get
            {
                // Empty text reads as 0. Otherwise CUtil.ConvertValue parses the text, which may
                // include grouping spaces.
                return !string.IsNullOrEmpty(txtValue.Text) ? CUtil.ConvertValue(txtValue.Text) : 0;
            }

            set
            {
                // Writing 0 clears the box. Other values get grouped digits, for example 1234567
                // is shown as "1 234 567".
                txtValue.Text = value == 0 ? string.Empty : string.Format("{0:# ### ###}", value);
            }
        }

        public string PUnit
        {
            get
            {
                return lbUnit.Text;
            }

            set
            {
                lbUnit.Text = value;
            }
        }

        public bool PAllowEmpty { get; set; }

        /// <summary>
        /// The limits apply to PValue in the control's own unit. intScale is used only in the error
        /// message. For example, intMaxi 50 with intScale 1024 reports CUtil.ShowSize(51200). Empty
        /// text passes only when PAllowEmpty is set; otherwise it counts as 0 and is checked
        /// against intMini.
        /// </summary>
        public bool MCheckSizeLimits(int intMini, int intMaxi, int intScale,
            out string strErrMsg)
        {
            strErrMsg = string.Empty;

            if (this.PAllowEmpty && string.IsNullOrEmpty(txtValue.Text))
            {
                return true;
            }

            if (this.PValue < intMini)
            {
                strErrMsg = string.Format(Resources.UCTLSIZELIMIT_UnderMin, CUtil.ShowSize(intMini * intScale));
                return false;
            }

            if (this.PValue > intMaxi)
            {
                strErrMsg = string.Format(Resources.UCTLSIZELIMIT_OverMax, CUtil.ShowSize(intMaxi * intScale));
                return false;
            }

            return true;
        }

        public bool PIsValid
        {
            get
            {
                // False only when ConvertValue returns -1.
                return CUtil.ConvertValue(txtValue.Text) == INVALID ? false : true;
            }
        }

        void txtValue_Leave(object sender, EventArgs e)
        {
            // Trimming first makes whitespace-only text count as empty when empty input is
            // allowed.
            txtValue.Text = txtValue.Text.Trim();
            if (this.PAllowEmpty && string.IsNullOrEmpty(txtValue.Text))
            {
                return;
            }

            // Typed "1234567" becomes "1 234 567" when focus leaves.
            txtValue.Text = string.Format("{0:# ### ###}", CUtil.ConvertValue(txtValue.Text));
        }

        void RaiseValueChanged(object sender, EventArgs e)
        {
            // Forwards the text box as sender, not this control. Nothing is raised when there are
            // no subscribers.
            if (Value_Changed != null)
            {
                Value_Changed(sender, e);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Wires TextChanged to RaiseValueChanged and Leave to the reformatting handler.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlSizelimit));
            this.lbUnit = new System.Windows.Forms.Label();
            this.txtValue = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // lbUnit
            // 
            resources.ApplyResources(this.lbUnit, "lbUnit");
            this.lbUnit.Name = "lbUnit";
            // 
            // txtValue
            // 
            resources.ApplyResources(this.txtValue, "txtValue");
            this.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtValue.Name = "txtValue";
            this.txtValue.TextChanged += new System.EventHandler(this.RaiseValueChanged);
            this.txtValue.Leave += new System.EventHandler(this.txtValue_Leave);
            // 
            // uctlSizelimit
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.txtValue);
            this.Controls.Add(this.lbUnit);
            this.Name = "uctlSizelimit";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
