using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    // IWorkflowOperations contains methods for manipulating workflow states.
    public interface IWorkflowOperations
    {
        // GetFolderWorkflow gets the workflow attached to a folder.
        Workflow GetFolderWorkflow(string odmaid, List<Workflow> knownWorkflows);

        // SetFolderWorkFlow sets the folder workflow by its name.
        bool SetFolderWorkFlow(string odmaid, Workflow workflow);

        // SetDocumentState sets the workflow state of a document.
        bool SetDocumentState(string odmaid, WorkflowState state, string comment);

        // SetNextDocumentState sets the next workflow state of a document by its associated transitions. 
        bool SetNextDocumentState(string odmaid, Workflow workflow);

        // SetPreviousDocumentState sets the preceding workflow state of a document by its associated transitions.  
        bool SetPreviousDocumentState(string odmaid, Workflow workflow);

        // GetWorkflowstates gets a list of all possible workflow states for a given Workflow.
        List<WorkflowState> GetWorkflowStates(Workflow workflow);

        // GetDocumentWorkflowState gets the document's internal status code.
        WorkflowState GetDocumentWorkflowState(string odmaid, List<WorkflowState> workflowstates);
    }
}
