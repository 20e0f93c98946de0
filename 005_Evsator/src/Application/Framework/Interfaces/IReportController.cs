/*
 * Holds the list of reports, looks one up by name, and reloads or saves them.
 */
using System.Collections.Generic;
using Evsator.Application.Framework.Interfaces;

namespace Evsator.Application.Framework.Interfaces
{
    public interface IReportController
    {
        IList<IReport> ReportList { get; }
        IReport GetReport(string reportName);
        void ReloadReports();
        void SaveReports();
    }
}
