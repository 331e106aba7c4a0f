/*
 * Contexts log formatted lines and open nested scopes or batched CRUD-request scopes, and every
 * entry has a label and renders itself as a string at a given indent.
 */
using WSGSharp;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public interface ILogContext : ILogEntry
    {
        void Log(string line, params object[] args);
        ILogContext CreateScope(string scopeName, params object[] args);

        IMultipleRequestContext StartMultipleRequestScope(string title, params ICrudRequestMessage[] args);
    }

    public interface ILogEntry
    {
        string Label { get; }
        string CreateString(int indent);
    }
}
