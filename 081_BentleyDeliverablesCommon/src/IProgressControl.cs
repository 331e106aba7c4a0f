using System;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Progress of the steps of an import or upload, handed on to an <see cref="IProgressUI"/>.
    /// </summary>
    public interface IProgressControl
    {
        Guid StartNextStep(string stageName, long totalSize);

        void EndStep(Guid stageId);

        bool WasCanceled();

        void SetProgress(Guid stageId, long bytesSent, long totalBytes);

        void SetCancellationListener(ICancellationListener listener);

        void ShowProgress();

        void ResetForNext();
    }

    /// <summary>
    /// The view that shows the progress of an import (not thread-safe).
    /// </summary>
    public interface IProgressUI
    {
        Guid StartNextStep(string stageName, ulong totalSize);

        bool WasCanceled();

        void SetProgress(Guid stageId, ulong bytesSent, ulong totalBytes);

        void SetCancellationListener(ICancellationListener listener);

        void Show();
    }
}
