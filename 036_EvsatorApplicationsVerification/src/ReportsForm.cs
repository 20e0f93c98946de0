/*
 * Lists saved reports on the left and shows the result of running one in a read-only grid on the
 * right. Running goes through a ReportRunnerDelegate. By default BuiltInReportRunner runs the
 * single selected report, but one DisplayForm overload supplies its own runner and hides the list
 * and menu. RefreshReport fills the shared BindingSource from the runner and rebinds the grid,
 * while DoControlSensitivity recomputes enabled states and the caption from the selection count,
 * the runner and mReportTitle; most handlers call it after acting. Edits, renames and deletions
 * keep the controller's ReportList and the list view items in step, and each item's Tag holds its
 * IReport.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Media;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework.Interfaces;
using log4net;

namespace Evsator.Applications.Verification
{
    using Evsator.Application.Framework;
    using Evsator.Application.Framework.Source;

    public partial class ReportsForm : Form
    {
        /// <summary>
        /// Provides the report controller (list, lookup by name, saving) and the remote
        /// communications object passed to a report when it runs.
        /// </summary>
        private readonly IApplicationFramework mApplicationFramework;

        // Delegates
        public delegate DataTable ReportRunnerDelegate(out string reportTitle);


        /// <summary>
        /// Fetches the logger from LogManager on every access. The attributes on these runtime-only
        /// properties keep them out of the designer's property grid and generated code.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        private static ILog L
        {
            get
            {
                return LogManager.GetLogger(typeof(ReportsForm));
            }
        }


        /// <summary>
        /// Returns the controller's own list rather than a copy, so the Remove call in DeleteReport
        /// changes the controller's list directly.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IReport> ReportList
        {
            get
            {
                return mApplicationFramework.ReportController.ReportList;
            }
        }


        /// <summary>
        /// Null unless exactly one item is selected, so with none or several selected the built-in
        /// runner has nothing to run.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IReport SelectedReport
        {
            get
            {
                if (reportsListView.SelectedItems.Count != 1)
                {
                    return null;
                }

                return (IReport)reportsListView.SelectedItems[0].Tag;
            }
        }

        /// <summary>
        /// Casts each selected item's Tag to IReport in list order. The result is empty when
        /// nothing is selected.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IReport> SelectedReportList
        {
            get
            {
                return reportsListView.SelectedItems.Cast<ListViewItem>().Select(x => (IReport) x.Tag).ToList().AsReadOnly();
            }
        }


        /// <summary>
        /// Setting a runner clears the stored title and recomputes control states, so the Refresh
        /// controls follow whether a runner exists. The caption only gets a title again after the
        /// next RefreshReport.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ReportRunnerDelegate ReportRunner
        {
            get
            {
                return mReportRunner;
            }
            set
            {
                mReportRunner = value;
                mReportTitle = string.Empty;
                DoControlSensitivity();
            }
        }
        /// <summary>
        /// Sits between the runner's output and the grid. Load binds the grid to it, and
        /// RefreshReport replaces its DataSource on each run.
        /// </summary>
        private readonly BindingSource bindingSource = new BindingSource();
        /// <summary>
        /// When null, RefreshReport binds null and both Refresh controls are disabled.
        /// </summary>
        private ReportRunnerDelegate mReportRunner = null;
        /// <summary>
        /// Written through the runner's out parameter and shown in brackets in the caption by
        /// DoControlSensitivity.
        /// </summary>
        private string mReportTitle = string.Empty;

        /// <summary>
        /// The runner is set before InitializeComponent, so the form runs the selected report
        /// unless ReportRunner is replaced later. helpProvider is created inside
        /// InitializeComponent, so the help namespace can only be set after it.
        /// </summary>
        public ReportsForm(IApplicationFramework framework)
        {
            mApplicationFramework = framework;
            mReportRunner = BuiltInReportRunner;

            InitializeComponent();
            // Set the help namespace
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        /// <summary>
        /// Returns a null table and an empty title when there is not exactly one selection, which
        /// unbinds the grid instead of throwing.
        /// </summary>
        private DataTable BuiltInReportRunner(out string reportTitle)
        {
            var report = SelectedReport;
            reportTitle = report != null ? report.Name : string.Empty;
            if (report == null)
            {
                return null;
            }

            return report.Run(mApplicationFramework.RemoteCommunications);
        }

        /// <summary>
        /// Rebuilds the list from ReportList in the same order, which the rename handler relies on
        /// when it indexes ReportList by item position. Name is set so key lookups by report name
        /// work. ImageIndex 0 shows the first image of imageList1 for read-only reports, and -1
        /// shows none. Clearing also drops the selection.
        /// </summary>
        private void PopulateListOfReports()
        {
            reportsListView.Focus();
            reportsListView.BeginUpdate();
            reportsListView.Items.Clear();

            foreach (var report in ReportList)
            {
                var item = reportsListView.Items.Add(report.Name);
                item.ImageIndex = report.IsReadOnly ? 0 : -1;
                item.Name = report.Name;
                item.Tag = report;
            }
            reportsListView.EndUpdate();
        }

        /// <summary>
        /// Runs the runner on the UI thread behind a wait cursor. The out argument is the field
        /// itself, so the title changes as soon as the runner assigns it, even if the run then
        /// throws. On failure the error is shown and logged, the grid keeps its previous data, and
        /// the finally block restores the cursor.
        /// </summary>
        public void RefreshReport()
        {
            var currentCursor = Cursor.Current;
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                bindingSource.DataSource = mReportRunner == null ? null : mReportRunner(out mReportTitle);
                // Mono's grid makes no columns when the bound source's list is replaced: bind it again.
                reportsDataGridView.DataSource = null;
                reportsDataGridView.DataSource = bindingSource;
                // Sizes each column to fit its widest cell, which means measuring every row.
                reportsDataGridView.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells);
            }
            catch (Exception ex)
            {
                ExceptionForm.Show(null, "The report could not be run.", ex);
                L.Error(ex.Message);
            }
            finally
            {
                Cursor.Current = currentCursor;
            }
        }

        /// <summary>
        /// Builds the form on the calling thread, then runs it on a new STA thread with its own
        /// message loop, so this method returns at once. The wait cursor covers only construction
        /// and thread start. STA is needed for the Clipboard call in the copy handler.
        /// </summary>
        public static void DisplayForm(IApplicationFramework framework)
        {
            var currentCursor = Cursor.Current;
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                // Display the form
                var localForm = new ReportsForm(framework);
                // Using STA to put it on its own thread
                var thread = new Thread(() =>
                {
                    localForm.CenterToScreen();
                    System.Windows.Forms.Application.Run(localForm);
                });
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
            }
            finally
            {
                Cursor.Current = currentCursor;
            }
        }


        /// <summary>
        /// Collapses the report list and hides the menu, so only the grid and toolbar remain. On
        /// the new thread, making the form visible raises Load, which binds the grid and fills the
        /// hidden list. RefreshReport then shows the supplied runner's result before the message
        /// loop starts.
        /// </summary>
        public static void DisplayForm(IApplicationFramework framework, ReportRunnerDelegate reportRunner)
        {
            var currentCursor = Cursor.Current;
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                // Display the form
                var localForm = new ReportsForm(framework);
                localForm.mainSplitContainer.Panel1Collapsed = true;
                localForm.MainMenuStrip.Visible = false;
                localForm.ReportRunner = reportRunner;
                // Using STA to put it on its own thread
                var thread = new Thread(() =>
                {
                    localForm.CenterToScreen();
                    localForm.Visible = true;
                    localForm.RefreshReport();
                    System.Windows.Forms.Application.Run(localForm);
                });
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
            }
            finally
            {
                Cursor.Current = currentCursor;
            }
        }



        /// <summary>
        /// Passing true opens the editor with no report, which makes it a create.
        /// </summary>
        private void AddNewReport()
        {
            EditReport(true);
        }

        /// <summary>
        /// Reruns the report first so the export holds current data. The CSV dialog then reads
        /// straight from the grid and is disposed after closing.
        /// </summary>
        private void ExportReport()
        {
            RefreshReport();

            var export = new ExportToCSV(reportsDataGridView);
            export.ShowDialog();
            export.Dispose();
        }

        /// <summary>
        /// When editing, this reads SelectedItems[0]. The Edit items are enabled only for exactly
        /// one selection. Nothing happens if the dialog is cancelled or the result Equals the
        /// original. While another report already has the name, a new Report is made with only Name
        /// and Query copied and " (Copy)" appended, so a taken name "Logins" becomes "Logins
        /// (Copy)", then "Logins (Copy) (Copy)". The report's own name still counts as free.
        /// </summary>
        private void EditReport(bool isNewAddedReport)
        {
            // Only look at selected reports when NOT adding a new report
            var selectedItem = !isNewAddedReport ? reportsListView.SelectedItems[0] : null;
            var report = selectedItem == null ? null : (IReport) selectedItem.Tag;

            var form = new ReportEditorForm()
            {
                Report = report
            };
            var result = form.ShowDialog(Owner);
            var updatedReport = form.Report;
            form.Dispose();
            if (result != DialogResult.OK) return;

            // Dont bother doing anything if there are no changes
            if (Equals(report, updatedReport)) return;
                
            // If this is a duplicate report then assign a different value.
            while (mApplicationFramework.ReportController.GetReport(updatedReport.Name) != null && mApplicationFramework.ReportController.GetReport(updatedReport.Name) != report)
            {
                updatedReport = new Report()
                {
                    Name = updatedReport.Name + " (Copy)",
                    Query = updatedReport.Query
                };
            }

            // A new report is appended and the list rebuilt. An edited one takes the original's
            // slot in ReportList, the original is deleted, and the list item is updated in place.
            // FindItemWithText matches by prefix, so focus goes to the first item whose text
            // starts with the name.
            if (report == null)
            {
                mApplicationFramework.ReportController.ReportList.Add(updatedReport);
                PopulateListOfReports();
            }
            else
            {
                var originalReportIndex = mApplicationFramework.ReportController.ReportList.IndexOf(report);
                mApplicationFramework.ReportController.ReportList[originalReportIndex] = updatedReport;
                report.Delete();
                selectedItem.Text = updatedReport.Name;
                selectedItem.Name = updatedReport.Name;
                selectedItem.Tag = updatedReport;
            }

            updatedReport.Save();
            reportsListView.FocusedItem = reportsListView.FindItemWithText(updatedReport.Name);
        }

        /// <summary>
        /// Copies the selection first because item.Remove changes SelectedItems during the loop. If
        /// any selected report is read-only, nothing is deleted. Each removal looks the report up
        /// by name in the controller. If an exception stops the loop, earlier deletions remain.
        /// </summary>
        private void DeleteReport()
        {
            try
            {
                var selectedListItems = reportsListView.SelectedItems.Cast<ListViewItem>().ToList();
                if (selectedListItems.Count == 0)
                {
                    MessageBox.Show("No report was selected.", "Invalid Report", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                if (MessageBox.Show("Are you sure you want to delete report(s) selected?", "Confirming Deletion", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.Cancel)
                {
                    return;
                }

                var readonlyReportSelect = false;
                foreach (var item in selectedListItems)
                {
                    var report = item.Tag as IReport;
                    if (report != null && report.IsReadOnly)
                    {
                        readonlyReportSelect = true;
                    }
                }
                    
                if (readonlyReportSelect)
                {
                    MessageBox.Show("Default audit log reports cannot be deleted.", "Delete Reports", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                    
                foreach (var item in selectedListItems)
                {
                    var report = item.Tag as IReport;
                    if (report != null && report.IsReadOnly == false)
                    {
                        ReportList.Remove(mApplicationFramework.ReportController.GetReport(report.Name));
                        item.Remove();
                        report.Delete();
                    }
                }

                PopulateListOfReports();
            }
            catch (Exception ex)
            {
                ExceptionForm.Show(null, "The report could not be deleted.", ex);
                L.Error(ex.Message);
            }
        }

        /// <summary>
        /// Delete needs at least one selection. Edit, Export and Run need exactly one, which
        /// matches SelectedReport and EditReport's use of SelectedItems[0]. Refresh depends only on
        /// having a runner. A title of "Logins" gives the caption "Reports [Logins]", while an
        /// empty or whitespace title gives "Reports".
        /// </summary>
        private void DoControlSensitivity()
        {
            // Reports - Select menu
            fileDeleteToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count != 0);
            fileEditReportToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count == 1);
            fileExitToolStripMenuItem.Enabled = true;
            fileExportToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count == 1);
            fileNewToolStripMenuItem.Enabled = true;
            fileRefreshToolStripMenuItem.Enabled = (mReportRunner != null);
            fileRunToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count == 1);

            // Reports - Popup Menu
            deleteToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count != 0);
            editToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count == 1);
            exportToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count == 1);
            newToolStripMenuItem.Enabled = true;
            runToolStripMenuItem.Enabled = (reportsListView.SelectedItems.Count == 1);

            // Reports - Toolbar
            refreshToolStripButton.Enabled = (mReportRunner != null);

            // Title
            Text = string.Format(@"Reports{0}{1}{2}",
                !string.IsNullOrWhiteSpace(mReportTitle) ? " [" : string.Empty,
                !string.IsNullOrWhiteSpace(mReportTitle) ? mReportTitle : string.Empty,
                !string.IsNullOrWhiteSpace(mReportTitle) ? "]" : string.Empty);
        }

        #region Events

        /// <summary>
        /// Most action handlers follow the action with DoControlSensitivity so menus, toolbar and
        /// caption reflect the new selection and title. The Edit handlers do not.
        /// </summary>
        private void newToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddNewReport();
            DoControlSensitivity();
        }

        private void editToolStripMenuItem_Click(object sender, EventArgs e)
        {
            EditReport(false);
        }

        private void runToolStripMenuItem_Click(object sender, EventArgs e)
        {
            RefreshReport();
            DoControlSensitivity();
        }

        private void exportToolStripMenuItem_Click(object sender, EventArgs e)
        {
            ExportReport();
            DoControlSensitivity();
        }

        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DeleteReport();
            DoControlSensitivity();
        }

        /// <summary>
        /// Each selected row becomes one line, and every cell's formatted value is preceded by a
        /// tab, so a row with cells "a" and "b" gives "\ta\tb\n". With no rows selected the text is
        /// empty, which Clipboard.SetText rejects, so the error dialog appears.
        /// </summary>
        private void copyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string output = "";
            try
            {
                for (int i = 0; i < reportsDataGridView.SelectedRows.Count; i++)
                {
                    for (int j = 0; j < reportsDataGridView.SelectedRows[i].Cells.Count; j++)
                    {
                        output += "\t" + reportsDataGridView.SelectedRows[i].Cells[j].FormattedValue;
                    }
                    output += "\n";
                }
                Clipboard.SetText(output);
            }
            catch (Exception ex)
            {
                ExceptionForm.Show(null, "Error copying selection to clipboard.", ex);
                L.Error(ex.Message);
            }
        }

        private void reportsContextMenuStrip_Opening(object sender, CancelEventArgs e)
        {
            DoControlSensitivity();
        }

        /// <summary>
        /// Wired to both Click and SelectedIndexChanged, so states update on mouse and keyboard
        /// selection.
        /// </summary>
        private void auditReportListView_Click(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }


        /// <summary>
        /// Sets the format on the column's default style rather than the single cell, so it applies
        /// to the whole column once any non-null DateTime cell is formatted, showing time to three
        /// fractional digits.
        /// </summary>
        private void dataGridView1_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (reportsDataGridView.Columns[e.ColumnIndex].ValueType == typeof(DateTime) && e.Value != null)
            {
                reportsDataGridView.Columns[e.ColumnIndex].DefaultCellStyle.Format = "yyyy-MM-dd HH:mm:ss.fff";
            }
        }

        /// <summary>
        /// Double-clicking a report runs it, through the current runner.
        /// </summary>
        private void auditReportView_DoubleClick(object sender, EventArgs e)
        {
            RefreshReport();
            DoControlSensitivity();
        }

        private void fileNewToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddNewReport();
            DoControlSensitivity();
        }

        private void exitToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            Close();
        }

        private void refreshToolStripButton_Click(object sender, EventArgs e)
        {
            RefreshReport();
            DoControlSensitivity();
        }

        /// <summary>
        /// Clears the designer's blank placeholder item by rebuilding the list, then sets initial
        /// control states.
        /// </summary>
        private void AuditLogReportsForm_Load(object sender, EventArgs e)
        {
            reportsDataGridView.DataSource = bindingSource;
            PopulateListOfReports();
            DoControlSensitivity();
        }

        private void fileEditReportToolStripMenuItem_Click(object sender, EventArgs e)
        {
            EditReport(false);
        }

        private void fileRunToolStripMenuItem_Click(object sender, EventArgs e)
        {
            RefreshReport();
            DoControlSensitivity();
        }

        private void fileExportToolStripMenuItem_Click(object sender, EventArgs e)
        {
            ExportReport();
            DoControlSensitivity();
        }

        private void fileDeleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DeleteReport();
            DoControlSensitivity();
        }

        private void fileToolStripMenuItem_DropDownOpening(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }

        /// <summary>
        /// A null label means the edit ended with no change. A blank label, or a name another item
        /// already uses, makes it beep, cancel, and reopen editing. The key lookup ignores case, so
        /// "logins" clashes with "Logins". A rename deletes the original, makes a new Report
        /// keeping the Query, puts it at the same index in ReportList, and saves all reports.
        /// </summary>
        private void reportsListView_AfterLabelEdit(object sender, LabelEditEventArgs e)
        {
            if (e.Label == null) return;

            var item = reportsListView.Items[e.Item];
            var originalReport = (IReport)item.Tag;

            if (String.IsNullOrWhiteSpace(e.Label))
            {
                SystemSounds.Beep.Play();
                e.CancelEdit = true;
                item.BeginEdit();
                return;
            }

            if (reportsListView.Items[e.Label] != null && reportsListView.Items[e.Label] != item)
            {
                SystemSounds.Beep.Play();
                e.CancelEdit = true;
                item.BeginEdit();
                return;
            }

            originalReport.Delete();
            var updatedReport = new Report()
            {
                Name = e.Label,
                Query = originalReport.Query
            };

            mApplicationFramework.ReportController.ReportList[e.Item] = updatedReport;
            mApplicationFramework.ReportController.SaveReports();
            item.Text = updatedReport.Name;
            item.Name = updatedReport.Name;
            item.Tag = updatedReport;
        }

        private void fileRefreshToolStripMenuItem_Click(object sender, EventArgs e)
        {
            RefreshReport();
            DoControlSensitivity();
        }

        #endregion Events
    }
}
