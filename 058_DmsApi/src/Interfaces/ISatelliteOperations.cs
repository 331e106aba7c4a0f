using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    // ISatelliteOperations contains methods for manipulation satellite documents.
    public interface ISatelliteOperations
    {
        // Add Adds a satellite document to a master document.
        bool Add(string masterOdmaid, string satelliteOdmaid);
                
        // Remove removes a satellite document from the master document.
        bool Remove(string masterOdmaid, string satelliteOdmaid);

        // Find finds whether a given document is a satellite to the master document.
        bool Find(string masterOdmaid, string satelliteOdmaid);

        // GetAll gets all satellite documents of the master document.
        List<string> GetAll(string masterOdmaid);

        // LockAll locks all satellite documents of the master document to the current user.
        bool LockAll(string masterOdmaid);

        // UnLockAll removes satellite document locks of the master document from the current user.
        bool UnLockAll(string masterOdmaid);

        // FreeAll removes satellite document modifications from the master document, providing the original versions as of the last check-in.
        bool FreeAll(string masterOdmaid);
    }
}
