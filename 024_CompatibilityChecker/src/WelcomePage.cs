using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace CompatibilityChecker
{
    /// <summary>
    /// The welcome text, which is also the help the report links to: each issue's help section is
    /// found by the id.
    /// </summary>
    public class WelcomePage : UserControl
    {
        // Anchor, title and text of each section; the first one is the welcome.
        private static readonly String[][] Sections =
        {
            new[] { "", "Helm 3 compatibility check",
                "This program reads the Helm 3 server on this machine: its resellers, their users, the users' " +
                "packages and the packages' domains, and lists what stands in the way of migrating them. " +
                "Press Check to start. In the report, double click an issue to read its help here." },
            new[] { "HelmVersion", "Helm version not supported",
                "Migration works with Helm 3.2 or later; an older server is not detected as Helm 3. " +
                "Upgrade Helm, then run the check again." },
            new[] { "DomainName", "Domain name is invalid",
                "A domain name has at least two labels separated by dots. A label holds letters, digits and " +
                "hyphens, has at most 63 characters and neither begins nor ends with a hyphen. The mail " +
                "accounts of a domain whose name breaks these rules are not backed up. Rename the domain " +
                "before the migration." }
        };

        private RichTextBox m_text;
        private Dictionary<String, int> m_anchors = new Dictionary<String, int>();
        private System.ComponentModel.IContainer components = null;

        public WelcomePage()
        {
            InitializeComponent();

            foreach (String[] section in Sections)
            {
                m_anchors[section[0]] = m_text.TextLength;
                m_text.AppendText(section[1] + "\n" + section[2] + "\n\n");
            }
            Font titleFont = new Font(m_text.Font, FontStyle.Bold);
            foreach (String[] section in Sections)
            {
                m_text.Select(m_anchors[section[0]], section[1].Length);
                m_text.SelectionFont = titleFont;
            }
            m_text.Select(0, 0);
        }

        /// <summary>
        /// Scrolls to the help section of the given id and selects its title; an unknown id leaves the
        /// text where it is.
        /// </summary>
        public void NavigateToAnchor(String anchor)
        {
            int start;
            if (m_anchors.TryGetValue(anchor, out start))
            {
                int end = m_text.Text.IndexOf('\n', start);
                m_text.Select(start, end - start);
                m_text.ScrollToCaret();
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

        private void InitializeComponent()
        {
            this.m_text = new System.Windows.Forms.RichTextBox();
            this.SuspendLayout();
            //
            // m_text
            //
            this.m_text.BackColor = SystemColors.Window;
            this.m_text.BorderStyle = BorderStyle.None;
            this.m_text.Dock = DockStyle.Fill;
            this.m_text.HideSelection = false;
            this.m_text.Name = "m_text";
            this.m_text.ReadOnly = true;
            this.m_text.TabIndex = 0;
            //
            // WelcomePage
            //
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.m_text);
            this.Name = "WelcomePage";
            this.Padding = new Padding(8);
            this.Size = new Size(797, 645);
            this.ResumeLayout(false);
        }
    }
}
