namespace DmsApi.Interfaces
{
    // IPollingSet contains methods for registering documents for polling and for starting the polling itself. Useful for attaching and detaching lock dialogs and for following webseal authentication.
    public interface IPollingSet
    {

        // AddDocument marks a document as an "interesting document" to be checked by the polling process. 
        bool AddDocument(string documentOdmaid);

        // RemoveDocument unmarks a document as an "interesting document" the be checked by the polling process.
        bool RemoveDocument(string documentOdmaid);

        // SetTimeToWait sets the time to wait in milliseconds.
        bool SetTimeToWait(long milliseconds);

        // Start starts the polling process of the DMS waiting at least until the DMS is ready for the next poll.
        bool Start();

        // Stop stops the polling process. No-Op if polling is not started.
        bool Stop();

        // Sleep sleeps some milliseconds and the performs a pollround after waking up.
        bool Sleep(long milliseconds);

        // Clear removes all loaded documents.
        bool Clear();

        // register a delegate to receive DocumentChanged Callbacks.
        event DocumentChangedEventHandler DocumentChanged;
        
    }
}
