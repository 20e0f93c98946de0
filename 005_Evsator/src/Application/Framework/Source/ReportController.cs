/*
 * Keeps the reports found in ReportsDirectory as Report objects, one per file of any extension.
 * Each report is named by its file name without the extension and holds the file's text as its
 * query. The list loads on the first access to ReportList and again on each ReloadReports call.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using Evsator.Application.Framework.Interfaces;
using log4net;

namespace Evsator.Application.Framework.Source
{
    class ReportController : IReportController
    {
        #region Fields & Properties
        static ILog L { get { return LogManager.GetLogger(typeof(ReportController)); } }
        List<IReport> mReportList;
        public IList<IReport> ReportList
        {
            get
            {
                if (mReportList == null) ReloadReports();
                return mReportList;
            }
        }
        #endregion

        #region Interface Implementation
        /// <summary>
        /// Matches names ignoring case and returns the first match, or null when nothing matches.
        /// </summary>
        public IReport GetReport(string reportName)
        {
            foreach (var r in ReportList)
                if (string.Equals(r.Name, reportName, StringComparison.OrdinalIgnoreCase))
                    return r;
            return null;
        }
        /// <summary>
        /// The list is replaced before any file is read. If reading a file throws, the exception is
        /// only logged and the list keeps the files read before it. A missing directory gives an
        /// empty list.
        /// </summary>
        public void ReloadReports()
        {
            try
            {
                mReportList = new List<IReport>();
                string[] fileList = new string[0];
                if (Directory.Exists(Evsator.Application.Framework.AppFramework.ReportsDirectory)) fileList = Directory.GetFiles(Evsator.Application.Framework.AppFramework.ReportsDirectory);
                foreach (string file in fileList)
                {
                    var r = new Report();
                    r.Name = Path.GetFileNameWithoutExtension(file);
                    r.Query = File.ReadAllText(file);
                    mReportList.Add(r);
                }
            }
            catch (Exception ex)
            {
                L.Error(ex.Message);
            }
        }
        public void SaveReports()
        {
            foreach (var r in ReportList)
                r.Save();
        }
        #endregion
    }
}
