/*
 * A named SQL report stored as ReportsDirectory/<Name>.sql. Run sends Query through the given
 * remote communications object and turns the returned column names and rows into a DataTable. Save
 * and Delete work on the file, and Save writes to a separate file when the report's file is
 * read-only.
 */
using System;
using System.Data;
using System.IO;
using System.Collections.Generic;
using System.Drawing;

namespace Evsator.Application.Framework.Source
{
    public class Report : Evsator.Application.Framework.Interfaces.IReport
    {
        #region Fields
        string mName = string.Empty;
        string mQuery = string.Empty;
        #endregion

        #region Constructor
        public Report() { }
        public Report(Evsator.Application.Framework.Interfaces.IReport other)
        {
            if (other == null) return;
            Name = other.Name;
            Query = other.Query;
        }
        #endregion

        #region Interface Implementation
        /// <summary>
        /// A missing file counts as writable, so Save then writes to Path.
        /// </summary>
        public bool IsReadOnly
        {
            get { return File.Exists(Path) ? new FileInfo(Path).IsReadOnly : false; }
        }
        public string Name
        {
            get { return mName ?? string.Empty; }
            set { mName = value ?? string.Empty; }
        }
        public string Path
        {
            get { return System.IO.Path.Combine(Evsator.Application.Framework.AppFramework.ReportsDirectory, Name + ".sql"); }
        }
        public string Query
        {
            get { return mQuery ?? string.Empty; }
            set { mQuery = value ?? string.Empty; }
        }
        public void Delete()
        {
            if (File.Exists(Path)) File.Delete(Path);
        }
        /// <summary>
        /// All columns are added and typed before any row is added. Each column takes the type of
        /// its first non-null value that is not byte[] or Image; if no value qualifies, the column
        /// keeps DataColumn's default string type. Each row must hold exactly one value per column.
        /// </summary>
        public DataTable Run(Evsator.Application.Framework.IRemoteCommunications remote)
        {
            if (remote == null) throw new ArgumentNullException("remote");

            IList<string> columnNames;
            IList<IList<object>> data;
            remote.PerformQuery(Query, out data, out columnNames);
            DataTable t = new DataTable();
            for (int c = 0; c < columnNames.Count; c++)
            {
                string name = columnNames[c];
                // Example: the names "Id", "Id" and a blank third name become Id, Id 1 and Column
                // 2.
                if (string.IsNullOrWhiteSpace(name)) name = "Column " + c;
                // A name that is already taken gets a numeric suffix so that each column name is unique.
                string baseName = name;
                for (int k = 1; t.Columns.Contains(name); k++) name = baseName + " " + k;
                DataColumn n = t.Columns.Add(name);
                foreach (var r in data)
                {
                    Type type = r[c] != null ? r[c].GetType() : null;
                    if (type != null && type != typeof(byte[]) && type != typeof(Image))
                    {
                        n.DataType = type;
                        break;
                    }
                }
            }
            foreach (var r in data)
            {
                DataRow t2 = t.NewRow();
                t2.ItemArray = new List<Object>(r).ToArray();
                t.Rows.Add(t2);
            }
            return t;
        }
        public void Save()
        {
            string path = Path;
            // Writing over a read-only file throws, so the query goes to "Original <Name>.sql" in
            // the same directory instead.
            if (IsReadOnly) path = System.IO.Path.Combine(Evsator.Application.Framework.AppFramework.ReportsDirectory, "Original " + Name + ".sql");
            File.WriteAllText(path, Query);
        }
        #endregion
    }
}
