using System;
using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    // IReferenceOperations contains methods for manipulating compound documents.
    public interface IReferenceOperations
    {
        // Add adds a reference to a master document.
        bool Add(string masterOdmaid, ReferenceInformation refinfo);

        // Update Updates the reference to a new location (after renaming or moving the references).
        // Also the identity of the target document might be be changed to point to a different version than the one referenced before.
        bool Update(string masterOdmaid, ReferenceInformation refinfo);

        // Remove removes a reference from the master document.
        // The identity of the target document is given by the Refinfo structure.
        // This overload really only sets the item's delete flag to true - no changes are uploaded (use updateDocument in this case).
        bool Remove(string masterOdmaid, ReferenceInformation refinfo);

        // Remove behaves the same way as the overload cited above, but this version of the Remove operates on the item's refElm rather then an reference object.
        bool Remove(string masterOdmaid, ulong refElmId);

        // GetReferenceByRefElmId get a reference with given refElmId
        ReferenceInformation GetReferenceByRefElmId(string masterOdmaid, UInt64 refElmId);

        ReferenceInformation GetReferenceByHierarhy(string masterOdmaid, List<UInt64> refElmIdsPath);

        // GetDirectReferences gets all current top-level references of the master document.
        List<ReferenceInformation> GetDirectReferences(string masterOdmaid);

        // SetReadOnlyForNotWriteableReferences sets the "read-only" attribute on all references belonging to the master document that cannot currently be modified.
        bool SetReadOnlyForNotWriteableReferences(string masterOdmaid, bool setReadOnly);

        // GetAllSelectedReferences gets a list of the refElmIds of all currently enabled reference items of the master document.
        List<string> GetAllSelectedReferences(string masterOdmaid);

        // GetReferencesTo get reference to document with given odmaid
        List<ReferenceInformation> GetReferencesTo(string documentOdmaid);
    }

}
