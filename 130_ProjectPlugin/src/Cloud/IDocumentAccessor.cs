using System;

namespace ProjectPlugin.Cloud
{
    public interface IDocumentAccessor : IDisposable
    {
        string LocalPath { get; }
        string DocumentMoniker { get; }
        bool IsValid { get; }
    }
}
