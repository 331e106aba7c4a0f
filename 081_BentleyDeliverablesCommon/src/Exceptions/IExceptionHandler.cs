namespace Bentley.Deliverables.Common.Exceptions
{
    /// <summary>Logs a failed condition and throws.</summary>
    public interface IExceptionHandler
    {
        void LogAndThrow(bool condition, string message, string parameterName);
    }

    /// <summary>An exception whose message is meant for the user.</summary>
    public interface IExceptionForDisplay
    {
        string Title { get; }

        string Details { get; }
    }
}
