/*
 * Builds a fixed-size panel holding a please-wait label above a marquee progress bar, all laid out
 * in InitializeComponent, with no other behavior.
 */
using System.Drawing;
using System.Windows.Forms;

namespace CompatibilityChecker
{
    public class WaitPage : UserControl
    {
        public WaitPage()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            // The container is released only on explicit disposal, not on the finalizer path, and
            // only if it exists.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Wait page InitializeComponent
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            ProgressBar progressBar = new System.Windows.Forms.ProgressBar();
            Label label = new System.Windows.Forms.Label();
            this.SuspendLayout();
            //
            // progressBar
            //
            progressBar.Anchor = AnchorStyles.None;
            progressBar.Location = new Point(32, 80);
            progressBar.Name = "progressBar1";
            progressBar.Size = new Size(259, 23);
            progressBar.Style = ProgressBarStyle.Marquee;
            progressBar.TabIndex = 1;
            //
            // label1
            //
            label.Anchor = AnchorStyles.None;
            label.AutoSize = true;
            label.Location = new Point(48, 60);
            label.Name = "label1";
            label.Size = new Size(227, 13);
            label.TabIndex = 2;
            label.Text = "Checking for compatibility issues, please wait...";
            //
            // WaitPage
            //
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(label);
            this.Controls.Add(progressBar);
            this.Name = "WaitPage";
            this.Size = new Size(322, 167);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.ComponentModel.IContainer components = null;
        #endregion
    }
}
