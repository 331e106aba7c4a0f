using System;
using System.Linq;

namespace ProjectWise
{
    /// <summary>
    /// Helper class for references
    /// </summary>
    public static class ReferenceExtension
    {
        /// <summary>
        /// Overload function that returns the reference details between a master element and its references.
        /// This method will extract only the top-level references for a given master element.
        /// The elements returned from this function will NOT contain a reference list of their own.
        /// </summary>
        /// <param name="refs"></param>
        /// <param name="masterDocument">Specifies the master model on which to perform the reference search.
        /// To request the references of a property page application level or an item element the MasterModelId
        /// must be set to -1.</param>
        /// <param name="masterModelId">[Optional] If specified only references on this master model will be retrieved. If set to -1,
        /// all references on the given element regardless of the master model are returned</param>
        /// <param name="refElemId">[Optional] Optionally, a single reference can be identified with its id (returned from a 
        /// "GetToolRegisterName" query).If a ReferenceElementID is specified the reference name property is used
        /// instead of itemElementName to identify the reference element. This allows querying the properties of a
        /// reference element of a MicroStation model and an Excel worksheet for example. And the MasterModelId property
        /// can be set to the model ID used for the reference element itself.
        /// 
        /// For more details about how element identification is done within ProjectWise, see the "Selecting Element Sets"
        /// topic in the online ProjectWise Integration Server help.</param>
        /// <returns></returns>
        public static Reference.Properties[] Select(this ProjectWise.References refs, DocumentId masterDocument,
                                        int masterModelId = -1, UInt64 refElemId = 0 )
        {
            return refs.Select(masterDocument, masterModelId, refElemId);
        }
    }
}
