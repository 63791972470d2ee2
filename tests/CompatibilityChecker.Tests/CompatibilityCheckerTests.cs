/*
 * Each test writes an XML data file into its own temporary folder, which the HELM3_DATA variable
 * names, then runs Helm3Check either directly or through MainForm's Check button and compares the
 * text that ReportPage.GetReportText renders. Tab 0 of the report is the tree by reseller, user,
 * package and domain, and tab 1 is the problems view grouped by issue. Private fields and handlers
 * of the forms are reached by reflection through Field and Call, so renaming one of them breaks
 * these tests only when they run. Expected text is built with Lines and must match character for
 * character, including the lines that hold only spaces.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using CompatibilityChecker;
using HelmMigrator.Compatibility;
using Xunit;

namespace CompatibilityChecker.Tests
{
    // The Helm 3 stand-in's data file is a process setting (HELM3_DATA): these tests run one after
    // another. Windows Forms needs a display (xvfb-run).
    [Collection("Helm 3 data")]
    public class CompatibilityCheckerTests : IDisposable
    {
        // res1 sells to cli1 and cli2 and holds a package of its own, res2 sells to cli3, cli4 is the
        // administrator's. Four domain names break the name rule; cli2 and its domain are clean.
        const string Data = @"<helm3 version='3.2.1'>
  <user id='1' login='res1' reseller='true' />
  <user id='2' login='cli1' parent='1' />
  <user id='3' login='cli2' parent='1' />
  <user id='4' login='res2' reseller='true' />
  <user id='5' login='cli3' parent='4' />
  <user id='6' login='cli4' />
  <package id='1' name='Basic' user='2' />
  <package id='2' name='Basic' user='3' />
  <package id='3' name='Own' user='1' />
  <package id='4' name='Business' user='5' />
  <package id='5' name='Basic' user='6' />
  <domain id='1' name='example.com' user='2' package='1' />
  <domain id='2' name='shop_example.com' user='2' package='1' />
  <domain id='3' name='example.net' user='3' package='2' />
  <domain id='4' name='intranet' user='1' package='3' />
  <domain id='5' name='-example.info' user='5' package='4' />
  <domain id='6' name='example.org' user='5' package='4' />
  <domain id='7' name='shop_example.biz' user='6' package='5' />
</helm3>";

        /// <summary>
        /// Expected in full in the report views; the help test expects only the part before the
        /// comma to be selected.
        /// </summary>
        const string Invalid = "Domain name is invalid, the mail accounts of the domain are not backed up";

        /// <summary>
        /// xUnit creates a new instance for every test, so every test gets its own folder; the GUID
        /// in N format is 32 hex digits with no dashes.
        /// </summary>
        readonly string m_dir = Path.Combine(Path.GetTempPath(), "checker-" + Guid.NewGuid().ToString("N"));

        public CompatibilityCheckerTests()
        {
            Directory.CreateDirectory(m_dir);
            // The variable is set before any file exists, and the unreadable-data test relies on
            // that: it never calls WriteData, so the check finds no file.
            Environment.SetEnvironmentVariable("HELM3_DATA", Path.Combine(m_dir, "helm3.xml"));
        }

        public void Dispose()
        {
            // The variable is cleared first, and the recursive Delete also removes helm3.xml.
            Environment.SetEnvironmentVariable("HELM3_DATA", null);
            Directory.Delete(m_dir, true);
        }

        void WriteData(string xml)
        {
            File.WriteAllText(Path.Combine(m_dir, "helm3.xml"), xml);
        }

        /// <summary>
        /// GetField returns null for a name it cannot find, so a renamed field surfaces as a
        /// NullReferenceException rather than as an assertion failure.
        /// </summary>
        static object Field(object owner, string name)
        {
            return owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        static void Call(object owner, string name, params object[] args)
        {
            // Invoke wraps anything the handler throws in a TargetInvocationException, so a
            // failing handler is reported under that type.
            owner.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, args);
        }

        /// <summary>
        /// Every line, including the last, ends with a newline, so Lines("a", "") gives "a", a
        /// newline, and then a second newline.
        /// </summary>
        static string Lines(params string[] lines)
        {
            return string.Join(Environment.NewLine, lines) + Environment.NewLine;
        }

        /// <summary>
        /// Presses Check on the program's window and pumps its messages until the check has ended;
        /// returns the report page then shown.
        /// </summary>
        static ReportPage RunCheck(MainForm form)
        {
            SynchronizationContext context = SynchronizationContext.Current;
            // Anything the form posts back through the synchronization context arrives as a window
            // message, which the DoEvents loop below runs on this thread; the previous context is
            // restored in finally.
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            try
            {
                Button check = (Button)Field(form, "m_checkButton");
                Panel pages = (Panel)Field(form, "m_pagePanel");
                // The welcome page must be showing before Check is pressed, and the wait page
                // right after the handler returns, so the check is still running when OnCheckClick
                // returns.
                Assert.IsType<WelcomePage>(pages.Controls[0]);
                Call(form, "OnCheckClick", check, EventArgs.Empty);
                Assert.IsType<WaitPage>(pages.Controls[0]);
                // The Check button becoming enabled again is taken as the end of the check. After
                // 30 seconds the loop gives up, and the assertion below then fails if the report
                // page is not showing.
                DateTime end = DateTime.Now.AddSeconds(30);
                while (!check.Enabled && DateTime.Now < end)
                {
                    Application.DoEvents();
                    Thread.Sleep(10);
                }
                return Assert.IsType<ReportPage>(pages.Controls[0]);
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(context);
            }
        }

        /// <summary>
        /// GetReportText renders whichever tab is selected, so the tests switch to index 1 to read
        /// the problems view.
        /// </summary>
        static void SelectTab(ReportPage page, int index)
        {
            ((TabControl)Field(page, "m_tabControl")).SelectedIndex = index;
        }

        [Fact]
        public void CheckShowsTheTreeOfTheDomainsWithIssuesAndTheirCounts()
        {
            WriteData(Data);
            using (MainForm form = new MainForm())
            {
                // cli2 and example.net are dropped, and so is example.org under cli3. res1 appears
                // both as reseller and as its own user because it holds package Own, so its 2 is
                // the sum of User 'res1' 1 and User 'cli1' 1. Clients with no parent, here cli4,
                // come last under '(administrator)'. Each leaf is followed by a line of spaces
                // that must be kept.
                ReportPage page = RunCheck(form);
                // cli2, its package and the clean domains are dropped; counts add up the subtree.
                Assert.Equal(Lines(
                    "Helm 3 (4 issues)",
                    "|",
                    "|--Reseller 'res1' (2 issues)",
                    "|  |",
                    "|  |--User 'res1' (1 issue)",
                    "|  |  |",
                    "|  |  `--Package 'Own' (1 issue)",
                    "|  |     |",
                    "|  |     `--Domain 'intranet' (1 issue)",
                    "|  |        |",
                    "|  |        `--" + Invalid + " (rename the domain before the migration)",
                    "|  |           ",
                    "|  `--User 'cli1' (1 issue)",
                    "|     |",
                    "|     `--Package 'Basic' (1 issue)",
                    "|        |",
                    "|        `--Domain 'shop_example.com' (1 issue)",
                    "|           |",
                    "|           `--" + Invalid + " (rename the domain before the migration)",
                    "|              ",
                    "|--Reseller 'res2' (1 issue)",
                    "|  |",
                    "|  `--User 'cli3' (1 issue)",
                    "|     |",
                    "|     `--Package 'Business' (1 issue)",
                    "|        |",
                    "|        `--Domain '-example.info' (1 issue)",
                    "|           |",
                    "|           `--" + Invalid + " (rename the domain before the migration)",
                    "|              ",
                    "`--Reseller '(administrator)' (1 issue)",
                    "   |",
                    "   `--User 'cli4' (1 issue)",
                    "      |",
                    "      `--Package 'Basic' (1 issue)",
                    "         |",
                    "         `--Domain 'shop_example.biz' (1 issue)",
                    "            |",
                    "            `--" + Invalid + " (rename the domain before the migration)",
                    "               "), page.GetReportText());
            }
        }

        [Fact]
        public void ProblemsViewGroupsAnIssueWithEachPlaceItStands()
        {
            WriteData(Data);
            ReportPage page = new ReportPage();
            page.SetReport(Helm3Check.Run());
            SelectTab(page, 1);
            string text = page.GetReportText();
            // The root counts all 4 domains carrying the issue. Under each domain the path runs
            // upward: package, then user, then reseller. Only the first and last groups are
            // asserted.
            Assert.StartsWith(Lines(
                Invalid + " (4 issues)",
                "|",
                "|--Domain 'intranet' (rename the domain before the migration)",
                "|  |",
                "|  `--Package 'Own'",
                "|     |",
                "|     `--User 'res1'",
                "|        |",
                "|        `--Reseller 'res1'",
                "|           ",
                "|--Domain 'shop_example.com' (rename the domain before the migration)"), text);
            Assert.EndsWith(Lines(
                "`--Domain 'shop_example.biz' (rename the domain before the migration)",
                "   |",
                "   `--Package 'Basic'",
                "      |",
                "      `--User 'cli4'",
                "         |",
                "         `--Reseller '(administrator)'",
                "            "), text);
        }

        [Fact]
        public void AnIssueDoubleClickedOpensItsHelp()
        {
            WriteData(Data);
            ReportPage page = new ReportPage();
            page.SetReport(Helm3Check.Run());
            TreeView problems = (TreeView)Field(page, "m_problemsTree");
            // Nodes[0] is the issue's root in the problems tree; the arguments are two clicks of
            // the left button at 0,0.
            Call(page, "OnNodeDoubleClick", problems, new TreeNodeMouseClickEventArgs(problems.Nodes[0], MouseButtons.Left, 2, 0, 0));
            Assert.Equal("Help", ((TabControl)Field(page, "m_tabControl")).SelectedTab.Text);
            RichTextBox help = (RichTextBox)((Control)Field(page, "m_helpPage")).Controls[0];
            // Double-clicking switches to the Help tab and selects the heading of that issue in
            // the help page's first control.
            Assert.Equal("Domain name is invalid", help.SelectedText);
        }

        [Fact]
        public void ServerBelowHelm32IsAnErrorListedOnItsOwn()
        {
            WriteData("<helm3 version='3.1.9'><user id='1' login='res1' reseller='true' /></helm3>");
            ReportPage page = new ReportPage();
            page.SetReport(Helm3Check.Run());
            // With no domains, the only line is the version issue, directly under the root, which
            // counts it as 1.
            Assert.Equal(Lines(
                "Helm 3 (1 issue)",
                "|",
                "`--Helm 3 version 3.1.9 is not supported (upgrade Helm to 3.2 or later)",
                "   "), page.GetReportText());
            // Issues of the server itself are neither grouped nor counted in the problems view.
            SelectTab(page, 1);
            // Here the problems view shows just the message, followed by an empty last line.
            Assert.Equal(Lines("Helm 3 version 3.1.9 is not supported (upgrade Helm to 3.2 or later)", ""),
                page.GetReportText());
        }

        [Fact]
        public void ServerWithoutIssuesSaysSoInBothViews()
        {
            WriteData("<helm3 version='3.2'><user id='1' login='cli1' /><package id='1' name='Basic' user='1' />" +
                "<domain id='1' name='example.com' user='1' package='1' /></helm3>");
            ReportPage page = new ReportPage();
            page.SetReport(Helm3Check.Run());
            // Version '3.2' is accepted without a third part. With no issues, the root header
            // carries no count.
            Assert.Equal(Lines("Helm 3", "|", "`--No compatibility issues detected.", "   "), page.GetReportText());
            SelectTab(page, 1);
            Assert.Equal(Lines("No compatibility issues detected.", ""), page.GetReportText());
        }

        [Fact]
        public void CheckThatCannotReadHelmShowsTheErrorInsteadOfTheTree()
        {
            // HELM3_DATA names a file that isn't there.
            using (MainForm form = new MainForm())
            {
                // lines[1] is the "|" connector, so lines[2] holds the read error, which takes the
                // place of the whole tree.
                ReportPage page = RunCheck(form);
                string[] lines = page.GetReportText().Split(new[] { Environment.NewLine }, StringSplitOptions.None);
                Assert.Equal("Helm 3", lines[0]);
                // The file's full path ends the message, which is why helm3.xml is found within
                // it.
                Assert.StartsWith("`--Cannot read Helm 3: Could not find file", lines[2]);
                Assert.Contains("helm3.xml", lines[2]);
            }
        }

        [Fact]
        public void VersionThatIsNotDottedEndsTheCheck()
        {
            WriteData("<helm3 version='3'><user id='1' login='res1' reseller='true' /></helm3>");
            // Unlike a missing file, a version without a dot is not turned into a report line: Run
            // throws, with the ArgumentException kept as the inner exception.
            FatalErrorException e = Assert.Throws<FatalErrorException>(() => Helm3Check.Run());
            Assert.IsType<ArgumentException>(e.InnerException);
        }
    }
}
