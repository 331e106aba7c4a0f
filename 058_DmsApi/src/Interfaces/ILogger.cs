namespace DmsApi.Interfaces
{
    // ILogger contains methods to log activities from DmsApi and other API components.
    public interface ILogger {
        void    WriteTrace   (string        message);
        void    WriteDebug   (string        message);
        void    WriteInfo    (string        message);
        void    WriteWarning (string        message);
        void    WriteError   (string        message);
    }
}
