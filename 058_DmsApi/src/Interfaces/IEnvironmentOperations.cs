using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    // IEnvironmentOperations contains methods for manipulating environment information of a folder or its documents.
    public interface IEnvironmentOperations
    {
        // GetAttributeDefinitions gets a list of all available attribute definitions at this level.
        List<EnvironmentAttribute> GetAttributeDefinitions(Environment env);

        // GetDocumentAttributes gets a list of all current attribute values in a document.
        List<EnvironmentAttribute> GetDocumentAttributes(Environment env, string odmaid);

        // SetDocumentAttributes sets the attribute values in a document.
        bool SetDocumentAttributes(Environment env, string odmaid, List<EnvironmentAttribute> attrs);

        // GetFolderEnvironment gets the attached environment at a specific folder.
        Environment GetFolderEnvironment(string folderOdmaid, List<Environment> knownEnvironments);
    }
}
