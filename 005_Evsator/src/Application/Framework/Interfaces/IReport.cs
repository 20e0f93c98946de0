/*
 * A named report holding a query that runs through a remote connection into a DataTable, and that
 * can be saved or deleted.
 */
using System.Data;
using Evsator.Application.Framework.Interfaces;

namespace Evsator.Application.Framework.Interfaces
{
    public interface IReport
    {
        bool IsReadOnly { get; }
        string Name { get; }
        string Path { get; }
        string Query { get; }
        void Delete();
        DataTable Run(Evsator.Application.Framework.IRemoteCommunications remote);
        void Save();
    }
}
