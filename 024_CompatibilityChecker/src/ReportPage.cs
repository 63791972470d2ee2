/*
 * Displays a compatibility Report as two trees that share one icon list. One tree mirrors the
 * report hierarchy, and the other groups non-root issues by their description. SetReport clears
 * both trees and then walks the report recursively. Each issue goes into the structure tree and is
 * copied at once into the problems tree, and issue counts are appended only after the walk.
 * SetError puts a single fatal-error entry in both trees instead. GetReportText renders one tree
 * as indented ASCII text, and double-clicking a node tagged with IssueInfo opens the help tab at
 * that issue's anchor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using HelmMigrator.Compatibility;

namespace CompatibilityChecker
{
    public class ReportPage : UserControl
    {
        /// <summary>
        /// Image keys into m_treeIcons; the maps below translate report types and severities to
        /// these keys.
        /// </summary>
        private const String ICON_ROOT = "helm";
        private const String ICON_RESELLER = "reseller";
        private const String ICON_USER = "user";
        private const String ICON_PACKAGE = "package";
        private const String ICON_DOMAIN = "domain";

        private const String ICON_ERROR = "error";
        private const String ICON_WARNING = "warning";
        private const String ICON_INFORMATION = "information";
        private const String ICON_FATAL_ERROR = "fatalError";
        private const String ICON_SUCCESS = "success";

        /// <summary>
        /// Unknown has no entry, so GetReportIcon returns null for reports deeper than Domain.
        /// </summary>
        private static Dictionary<ReportType, String> ReportIconMap = new Dictionary<ReportType, String>()
        {
            { ReportType.Root, ICON_ROOT },
            { ReportType.Reseller, ICON_RESELLER },
            { ReportType.User, ICON_USER },
            { ReportType.Package, ICON_PACKAGE },
            { ReportType.Domain, ICON_DOMAIN }
        };

        /// <summary>
        /// A severity without an entry here gets a null icon key from GetIssueIcon.
        /// </summary>
        private static Dictionary<IssueSeverity, String> IssueIconMap = new Dictionary<IssueSeverity, String>()
        {
            { IssueSeverity.Error, ICON_ERROR },
            { IssueSeverity.Warning, ICON_WARNING },
            { IssueSeverity.Information, ICON_INFORMATION }
        };

        /// <summary>
        /// Root has no entry, so FormatReportTarget prints the root target unchanged through "{0}".
        /// </summary>
        private static Dictionary<ReportType, String> ReportTargetFormatMap = new Dictionary<ReportType, String>()
        {
            { ReportType.Reseller, "Reseller '{0}'" },
            { ReportType.User, "User '{0}'" },
            { ReportType.Package, "Package '{0}'" },
            { ReportType.Domain, "Domain '{0}'" }
        };

        /// <summary>
        /// Assigned to both trees so that ImageKey values copied from structure nodes into the
        /// problems tree still resolve.
        /// </summary>
        private ImageList m_treeIcons;
        private TreeView m_structureTree;
        private TreeView m_problemsTree;
        private TabControl m_tabControl;
        private TabPage m_structureTreeTab;
        private TabPage m_helpPageTab;
        private WelcomePage m_helpPage;
        private System.ComponentModel.IContainer components = null;

        public ReportPage()
        {
            InitializeComponent();

            m_treeIcons = new ImageList();
            m_treeIcons.Images.Add(ICON_ROOT, Resource.root);
            m_treeIcons.Images.Add(ICON_RESELLER, Resource.reseller);
            m_treeIcons.Images.Add(ICON_USER, Resource.user);
            m_treeIcons.Images.Add(ICON_PACKAGE, Resource.package);
            m_treeIcons.Images.Add(ICON_DOMAIN, Resource.domain);
            m_treeIcons.Images.Add(ICON_ERROR, Resource.error);           
            m_treeIcons.Images.Add(ICON_WARNING, Resource.warning);
            m_treeIcons.Images.Add(ICON_INFORMATION, Resource.info);
            // Fatal errors reuse the error image under a key of their own.
            m_treeIcons.Images.Add(ICON_FATAL_ERROR, Resource.error);
            m_treeIcons.Images.Add(ICON_SUCCESS, Resource.success);            

            m_structureTree.ImageList = m_treeIcons;
            m_problemsTree.ImageList = m_treeIcons;
        }

        public void SetReport(Report report)
        {
            // Must run first because AddToProblemTree looks up existing top-level nodes by text.
            ResetState();
            int issueCount = AddToStructureTree(m_structureTree.Nodes, report, 0);
            // Runs after the whole walk so each group node's child count is final.
            FinalizeProblemTree();

            // The depth-0 node is never removed by AddToStructureTree, so Nodes[0] exists after
            // the walk.
            TreeNode rootNode = m_structureTree.Nodes[0];
            if (issueCount == 0)
            {
                const String successText = "No compatibility issues detected.";
                AddSubNode(rootNode.Nodes, successText, ICON_SUCCESS, null);
                AddSubNode(m_problemsTree.Nodes, successText, ICON_SUCCESS, null);
            }
            rootNode.Expand();
        }

        public void SetError(FatalErrorException error)
        {
            ResetState();
            TreeNode rootNode = AddSubNode(m_structureTree.Nodes, "Helm 3", ICON_ROOT, null);
            AddSubNode(rootNode.Nodes, error.Message, ICON_FATAL_ERROR, null);
            rootNode.Expand();

            AddSubNode(m_problemsTree.Nodes, error.Message, ICON_FATAL_ERROR, null);
        }

        public String GetReportText()
        {
            // Any tab other than the structure tab, including Help, exports the problems tree.
            TreeView tree = (m_tabControl.SelectedTab == m_structureTreeTab) ? m_structureTree : m_problemsTree;
        
            StringBuilder reportBuilder = new StringBuilder();
            foreach (TreeNode node in tree.Nodes)
            {
                SaveReport(node, reportBuilder);
            }
            return reportBuilder.ToString();
        }

        private void ResetState()
        {
            m_structureTree.Nodes.Clear();
            m_problemsTree.Nodes.Clear();
        }

        /// <summary>
        /// Returns the issue total for this report and all its descendants. For example, a reseller
        /// with no own issues whose two users have 1 and 2 issues returns 3 and gets the text
        /// "Reseller 'x' (3 issues)".
        /// </summary>
        private int AddToStructureTree(TreeNodeCollection nodes, Report report, int depth)
        {
            ReportType reportType = GetReportType(depth);

            TreeNode reportNode = AddSubNode(nodes, FormatReportTarget(report, reportType), 
                GetReportIcon(reportType), null);

            foreach (var issue in report.Issues)
            {
                AddSubNode(reportNode.Nodes, String.Format("{0} ({1})", issue.Description, issue.Action),
                    GetIssueIcon(issue), new IssueInfo(reportType, issue));
                // Called while reportNode is attached and its ancestors lack count suffixes, so
                // the copied texts carry no counts.
                AddToProblemTree(reportType, issue, reportNode);
            }

            int issueCount = report.Issues.Count;
            foreach (var subReport in report.SubReports)
            {
                issueCount += AddToStructureTree(reportNode.Nodes, subReport, depth + 1);
            }

            if (issueCount == 0)
            {
                // A subtree with no issues is removed, but the root stays so SetReport can read
                // Nodes[0].
                if (depth != 0)
                {
                    nodes.Remove(reportNode);
                }
            }
            else
            {
                reportNode.Text += String.Format(" ({0})", FormatIssueCount(issueCount));
            }
            return issueCount;
        }

        /// <summary>
        /// Root issues become top-level entries. Other issues are grouped under a top-level node
        /// whose text equals the description, and each occurrence adds one new chain beneath it, so
        /// a group's child count equals its occurrences.
        /// </summary>
        private void AddToProblemTree(ReportType reportType, Issue issue, TreeNode structureNode)
        {
            if (reportType == ReportType.Root)
            {
                AddSubNode(m_problemsTree.Nodes, String.Format("{0} ({1})", issue.Description, issue.Action),
                    GetIssueIcon(issue), new IssueInfo(reportType, issue));
            }
            else
            {
                TreeNode parentNode = null;
                foreach (TreeNode problemNode in m_problemsTree.Nodes)
                {
                    // Matching works only because group texts get their count suffix later, in
                    // FinalizeProblemTree.
                    if (problemNode.Text == issue.Description)
                    {
                        parentNode = problemNode;
                        break;
                    }
                }

                if (parentNode == null)
                {
                    parentNode = AddSubNode(m_problemsTree.Nodes, issue.Description, GetIssueIcon(issue),
                        new IssueInfo(reportType, issue));
                }

                TreeNode currentStructureNode = structureNode;
                TreeNode parentStructureNode;
                // Copies the structure path upward and nests each copy under the previous one, so
                // the chain reads reversed. A domain issue becomes group → domain (action) →
                // package → user → reseller, and the root is not copied because the loop stops
                // when Parent is null.
                while ((parentStructureNode = currentStructureNode.Parent) != null)
                {
                    String text = currentStructureNode.Text;
                    if (currentStructureNode == structureNode)
                    {
                        text += String.Format(" ({0})", issue.Action);
                    }
                    parentNode = AddSubNode(parentNode.Nodes, text, currentStructureNode.ImageKey, currentStructureNode.Tag);

                    currentStructureNode = parentStructureNode;
                }
            }
        }

        private void FinalizeProblemTree()
        {
            foreach (TreeNode node in m_problemsTree.Nodes)
            {
                // Every top-level node here carries an IssueInfo; the success node is added only
                // after this runs.
                IssueInfo info = (IssueInfo)node.Tag;
                if (info.ReportType != ReportType.Root)
                {
                    // Counts direct children, which is one per occurrence of the description.
                    node.Text += String.Format(" ({0})", FormatIssueCount(node.Nodes.Count));
                }
            }
        }

        private void SaveReport(TreeNode node, StringBuilder reportBuilder)
        {
            SaveReport(node, reportBuilder, "", "");
        }

        /// <summary>
        /// Writes the first text line after indent and any further lines after childIndent.
        /// Children of A being B and C yield "A", "|", "|--B", "|  ", "`--C", "   ". The last child
        /// gets "`--" and blank continuation instead of "|".
        /// </summary>
        private void SaveReport(TreeNode node, StringBuilder reportBuilder, string indent, string childIndent)
        {
            String[] lines = node.Text.Split('\n');
            reportBuilder.Append(indent);
            reportBuilder.AppendLine(lines[0]);

            for (int i = 1; i < lines.Length; ++i )
            {
                reportBuilder.Append(childIndent);
                reportBuilder.AppendLine(lines[i]);
            }

            if (node.Nodes.Count > 0)
            {
                reportBuilder.Append(childIndent);
                reportBuilder.AppendLine("|");

                for (int i = 0; i < node.Nodes.Count - 1; ++i)
                {
                    SaveReport(node.Nodes[i], reportBuilder, childIndent + "|--", childIndent + "|  ");
                }
                SaveReport(node.Nodes[node.Nodes.Count - 1], reportBuilder, childIndent + "`--", childIndent + "   ");
            }
            else
            {
                // A leaf gets a trailing spacer line that holds only the continuation prefix.
                reportBuilder.AppendLine(childIndent);
            }
        }

        private void OnNodeDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            // Group nodes and issue nodes carry IssueInfo; report nodes and the success or
            // fatal-error nodes carry null and are ignored.
            IssueInfo issueInfo = (IssueInfo)e.Node.Tag;
            if (issueInfo != null)
            {
                m_helpPage.NavigateToAnchor(GetHelpAnchor(issueInfo.Issue));
                m_tabControl.SelectTab(m_helpPageTab);
            }
        }

        private static String GetHelpAnchor(Issue issue)
        {
            // The help page anchor is the issue's Id as is.
            return issue.Id;
        }

        private static ReportType GetReportType(int depth)
        {
            // Depth maps to ReportType with an offset of one, so depths past 4 fall to Unknown.
            switch (depth)
            {
                case 0:
                    return ReportType.Root;
                case 1:
                    return ReportType.Reseller;
                case 2:
                    return ReportType.User;
                case 3:
                    return ReportType.Package;
                case 4:
                    return ReportType.Domain;
                default:
                    return ReportType.Unknown;
            }
        }

        private static TreeNode AddSubNode(TreeNodeCollection nodes, String name, String iconKey, Object tag)
        {
            // Passes an empty key and the same icon for the normal and selected states.
            TreeNode node = nodes.Add("", name, iconKey, iconKey);
            node.Tag = tag;
            return node;
        }

        /// <summary>
        /// Produces "1 issue" for exactly one and "{n} issues" otherwise, including zero.
        /// </summary>
        private static String FormatIssueCount(int count)
        {
            if (count == 1)
            {
                return "1 issue";
            }
            else
            {
                return String.Format("{0} issues", count);
            }
        }

        private static String GetReportIcon(ReportType type)
        {
            String iconKey;
            if (ReportIconMap.TryGetValue(type, out iconKey))
            {
                return iconKey;
            }
            return null;
        }

        private static String GetIssueIcon(Issue issue)
        {
            String iconKey;
            if (IssueIconMap.TryGetValue(issue.Severity, out iconKey))
            {
                return iconKey;
            }
            return null;
        }

        private static String FormatReportTarget(Report report, ReportType reportType)
        {
            String format;
            if (!ReportTargetFormatMap.TryGetValue(reportType, out format))
            {
                format = "{0}";
            }
            return String.Format(format, report.Target);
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
            this.m_problemsTree = new System.Windows.Forms.TreeView();
            this.m_structureTreeTab = new System.Windows.Forms.TabPage();
            this.m_structureTree = new System.Windows.Forms.TreeView();
            this.m_tabControl = new System.Windows.Forms.TabControl();
            this.m_helpPageTab = new System.Windows.Forms.TabPage();
            this.m_helpPage = new WelcomePage();
            System.Windows.Forms.TabPage m_problemsTreeTab = new System.Windows.Forms.TabPage();
            System.Windows.Forms.Label label1 = new System.Windows.Forms.Label();
            System.Windows.Forms.Label label2 = new System.Windows.Forms.Label();
            m_problemsTreeTab.SuspendLayout();
            this.m_structureTreeTab.SuspendLayout();
            this.m_tabControl.SuspendLayout();
            this.m_helpPageTab.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_problemsTreeTab
            // 
            m_problemsTreeTab.Controls.Add(label1);
            m_problemsTreeTab.Controls.Add(this.m_problemsTree);
            m_problemsTreeTab.Location = new System.Drawing.Point(4, 22);
            m_problemsTreeTab.Name = "m_problemsTreeTab";
            m_problemsTreeTab.Padding = new System.Windows.Forms.Padding(3);
            m_problemsTreeTab.Size = new System.Drawing.Size(789, 619);
            m_problemsTreeTab.TabIndex = 1;
            m_problemsTreeTab.Text = "View by problems";
            m_problemsTreeTab.UseVisualStyleBackColor = true;
            // 
            // label1
            // 
            label1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(3, 603);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(181, 13);
            label1.TabIndex = 1;
            label1.Text = "Double click on an issue to see help.";
            // 
            // m_problemsTree
            // 
            this.m_problemsTree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.m_problemsTree.Location = new System.Drawing.Point(3, 3);
            this.m_problemsTree.Name = "m_problemsTree";
            this.m_problemsTree.Size = new System.Drawing.Size(783, 597);
            this.m_problemsTree.TabIndex = 0;
            this.m_problemsTree.NodeMouseDoubleClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.OnNodeDoubleClick);
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Location = new System.Drawing.Point(-1, 3);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(225, 13);
            label2.TabIndex = 4;
            label2.Text = "Double click on an issue to see its description.";
            // 
            // m_structureTreeTab
            // 
            this.m_structureTreeTab.Controls.Add(label2);
            this.m_structureTreeTab.Controls.Add(this.m_structureTree);
            this.m_structureTreeTab.Location = new System.Drawing.Point(4, 22);
            this.m_structureTreeTab.Name = "m_structureTreeTab";
            this.m_structureTreeTab.Padding = new System.Windows.Forms.Padding(3);
            this.m_structureTreeTab.Size = new System.Drawing.Size(789, 619);
            this.m_structureTreeTab.TabIndex = 0;
            this.m_structureTreeTab.Text = "View by structure";
            this.m_structureTreeTab.UseVisualStyleBackColor = true;
            // 
            // m_structureTree
            // 
            this.m_structureTree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.m_structureTree.Location = new System.Drawing.Point(3, 19);
            this.m_structureTree.Name = "m_structureTree";
            this.m_structureTree.Size = new System.Drawing.Size(783, 597);
            this.m_structureTree.TabIndex = 3;
            this.m_structureTree.NodeMouseDoubleClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.OnNodeDoubleClick);
            // 
            // m_tabControl
            // 
            this.m_tabControl.Controls.Add(this.m_structureTreeTab);
            this.m_tabControl.Controls.Add(m_problemsTreeTab);
            this.m_tabControl.Controls.Add(this.m_helpPageTab);
            this.m_tabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_tabControl.Location = new System.Drawing.Point(0, 0);
            this.m_tabControl.Name = "m_tabControl";
            this.m_tabControl.SelectedIndex = 0;
            this.m_tabControl.Size = new System.Drawing.Size(797, 645);
            this.m_tabControl.TabIndex = 5;
            // 
            // m_helpPageTab
            // 
            this.m_helpPageTab.AccessibleRole = System.Windows.Forms.AccessibleRole.None;
            this.m_helpPageTab.Controls.Add(this.m_helpPage);
            this.m_helpPageTab.Location = new System.Drawing.Point(4, 22);
            this.m_helpPageTab.Name = "m_helpPageTab";
            this.m_helpPageTab.Padding = new System.Windows.Forms.Padding(3);
            this.m_helpPageTab.Size = new System.Drawing.Size(789, 619);
            this.m_helpPageTab.TabIndex = 2;
            this.m_helpPageTab.Text = "Help";
            this.m_helpPageTab.UseVisualStyleBackColor = true;
            // 
            // m_helpPage
            // 
            this.m_helpPage.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_helpPage.Location = new System.Drawing.Point(3, 3);
            this.m_helpPage.Name = "m_helpPage";
            this.m_helpPage.Size = new System.Drawing.Size(783, 613);
            this.m_helpPage.TabIndex = 0;
            // 
            // ReportPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.m_tabControl);
            this.Name = "ReportPage";
            this.Size = new System.Drawing.Size(797, 645);
            m_problemsTreeTab.ResumeLayout(false);
            m_problemsTreeTab.PerformLayout();
            this.m_structureTreeTab.ResumeLayout(false);
            this.m_structureTreeTab.PerformLayout();
            this.m_tabControl.ResumeLayout(false);
            this.m_helpPageTab.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Stored in node Tag; ReportType lets FinalizeProblemTree skip root-level issues, and
        /// Issue supplies the help anchor.
        /// </summary>
        private class IssueInfo
        {
            public IssueInfo(ReportType reportType, Issue issue)
            {
                this.ReportType = reportType;
                Issue = issue;
            }

            public ReportType ReportType { get; private set; }

            public Issue Issue { get; private set; }
        }

        /// <summary>
        /// Each value equals the depth that GetReportType maps to it plus one, and Unknown covers
        /// every other depth.
        /// </summary>
        private enum ReportType
        {
            Unknown = 0,
            Root = 1,
            Reseller = 2,
            User = 3,
            Package = 4,
            Domain = 5
        }
    }
}
