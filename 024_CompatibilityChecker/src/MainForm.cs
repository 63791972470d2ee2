/*
 * Drives a three-page window. The welcome page shows first; Check swaps in the wait page and
 * starts a BackgroundWorker, and the worker's completion puts either the report or the fatal error
 * on the report page. Only one page sits in the panel at a time, and the same page objects are
 * reused on every run. The report page then supplies the text that Save writes to disk.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using HelmMigrator.Compatibility;

namespace CompatibilityChecker
{
    /// <summary>
    /// The program's window: the welcome page, then the wait page while the check runs in the
    /// background, then the report (or the error that stopped the check), which can be saved as text.
    /// </summary>
    public class MainForm : Form
    {
        private Panel m_pagePanel;
        private WelcomePage m_welcomePage;
        private WaitPage m_waitPage;
        private ReportPage m_reportPage;
        private Button m_checkButton;
        private Button m_saveButton;
        private Button m_closeButton;
        private BackgroundWorker m_checkWorker;
        private System.ComponentModel.IContainer components = null;

        public MainForm()
        {
            InitializeComponent();
            ShowPage(m_welcomePage);
        }

        private void ShowPage(Control page)
        {
            // Clear detaches the previous page without disposing it, so that page can be shown
            // again later.
            m_pagePanel.Controls.Clear();
            m_pagePanel.Controls.Add(page);
        }

        private void OnCheckClick(object sender, EventArgs e)
        {
            // Both buttons stay disabled while the worker runs, so RunWorkerAsync is never called
            // on a busy worker, which would throw.
            m_checkButton.Enabled = false;
            m_saveButton.Enabled = false;
            ShowPage(m_waitPage);
            m_checkWorker.RunWorkerAsync();
        }

        private void OnCheckDoWork(object sender, DoWorkEventArgs e)
        {
            // Runs on a pool thread: whatever Run returns becomes e.Result, and whatever it throws
            // becomes e.Error in the completion handler.
            e.Result = Helm3Check.Run();
        }

        private void OnCheckCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Any other error is a fault of the program and is thrown again by e.Result.
            FatalErrorException error = e.Error as FatalErrorException;
            // RunWorkerCompleted is raised on the thread that started the worker, so the pages and
            // buttons can be changed here without Invoke.
            if (error != null)
            {
                m_reportPage.SetError(error);
            }
            else
            {
                m_reportPage.SetReport((Report)e.Result);
            }
            ShowPage(m_reportPage);
            m_checkButton.Text = "Check again";
            m_checkButton.Enabled = true;
            m_saveButton.Enabled = true;
        }

        private void OnSaveClick(object sender, EventArgs e)
        {
            using (SaveFileDialog dialog = new SaveFileDialog())
            {
                dialog.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*";
                dialog.FileName = "CompatibilityReport.txt";
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    File.WriteAllText(dialog.FileName, m_reportPage.GetReportText());
                }
            }
        }

        private void OnCloseClick(object sender, EventArgs e)
        {
            Close();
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
            this.m_pagePanel = new System.Windows.Forms.Panel();
            this.m_welcomePage = new WelcomePage();
            this.m_waitPage = new WaitPage();
            this.m_reportPage = new ReportPage();
            this.m_checkButton = new System.Windows.Forms.Button();
            this.m_saveButton = new System.Windows.Forms.Button();
            this.m_closeButton = new System.Windows.Forms.Button();
            this.m_checkWorker = new System.ComponentModel.BackgroundWorker();
            this.SuspendLayout();
            //
            // m_pagePanel
            //
            this.m_pagePanel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.m_pagePanel.Location = new Point(0, 0);
            this.m_pagePanel.Name = "m_pagePanel";
            this.m_pagePanel.Size = new Size(797, 645);
            //
            // pages
            //
            this.m_welcomePage.Dock = DockStyle.Fill;
            this.m_waitPage.Dock = DockStyle.Fill;
            this.m_reportPage.Dock = DockStyle.Fill;
            //
            // m_checkButton
            //
            this.m_checkButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.m_checkButton.Location = new Point(467, 655);
            this.m_checkButton.Name = "m_checkButton";
            this.m_checkButton.Size = new Size(100, 25);
            this.m_checkButton.TabIndex = 0;
            this.m_checkButton.Text = "Check";
            this.m_checkButton.Click += new EventHandler(this.OnCheckClick);
            //
            // m_saveButton
            //
            this.m_saveButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.m_saveButton.Enabled = false;
            this.m_saveButton.Location = new Point(577, 655);
            this.m_saveButton.Name = "m_saveButton";
            this.m_saveButton.Size = new Size(100, 25);
            this.m_saveButton.TabIndex = 1;
            this.m_saveButton.Text = "Save report...";
            this.m_saveButton.Click += new EventHandler(this.OnSaveClick);
            //
            // m_closeButton
            //
            this.m_closeButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.m_closeButton.Location = new Point(687, 655);
            this.m_closeButton.Name = "m_closeButton";
            this.m_closeButton.Size = new Size(100, 25);
            this.m_closeButton.TabIndex = 2;
            this.m_closeButton.Text = "Close";
            this.m_closeButton.Click += new EventHandler(this.OnCloseClick);
            //
            // m_checkWorker
            //
            this.m_checkWorker.DoWork += new DoWorkEventHandler(this.OnCheckDoWork);
            this.m_checkWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.OnCheckCompleted);
            //
            // MainForm
            //
            this.AcceptButton = this.m_checkButton;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(797, 690);
            this.Controls.Add(this.m_pagePanel);
            this.Controls.Add(this.m_checkButton);
            this.Controls.Add(this.m_saveButton);
            this.Controls.Add(this.m_closeButton);
            this.Name = "MainForm";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Helm 3 Compatibility Checker";
            this.ResumeLayout(false);
        }
    }
}
