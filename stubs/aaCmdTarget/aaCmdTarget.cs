// Stand-in for aaCmdTarget, the DMS client's command-target interop library: the command, document-info and
// command-handler contracts through which the client and the session file manager (034) exchange commands.
// Only the members that built code calls.
using System;

namespace aaCmdTarget
{
    [Flags]
    public enum DocumentStates
    {
        Undefined = 0,
        CheckedOut = 0x1,
        CopiedOut = 0x2,
        Exported = 0x4,
        Going = 0x8,
        Locked = 0x10,
        ReadOnly = 0x20,
        FinalStatus = 0x40,
        IsFinalStatus = FinalStatus,
        CheckedOutByOther = 0x80
    }

    [Flags]
    public enum HandledActions
    {
        None = 0,
        ContextMenu = 0x1,
        ItemClick = 0x2,
        ItemDoubleClick = 0x4,
        ItemActivate = 0x8
    }

    public enum CmdExecutionType
    {
        CmdSingle = 0,
        CmdFirstInQueue,
        CmdInQueue,
        CmdLastInQueue
    }

    public enum CmdHandleResult
    {
        CmdAllowed = 0,
        CmdCanceled,
        CmdOverloadedOk,
        CmdOverloadedFailed
    }

    public interface ISFMCommand
    {
        bool Execute(Guid documenID);
        bool IsChangingDMS();
        bool IsChangingLocalDocument();
        int getCmdID();
        string getCmdDisplayName();
        string getSupportedMimeType();
        DocumentStates getSupportedDocumentState();
        int getCmdGroupID();
        HandledActions getHandledActions();
        string SupportedIDCategories();
        bool IsMultiSeletionSupported();
    }

    public interface ISFMReferenceCommand : ISFMCommand
    {
        bool ExecuteEx(Guid documentID, Guid referenceID, long refelmid);
    }

    public interface ISFMDocInfo
    {
        Guid DocumentGuid { get; }
        string DocumentName { get; }
        string DocumentFileName { get; }
        string DocumentMimeType { get; }
        DocumentStates DocumentState { get; }
        object getProperty(string sName);
    }

    public interface ISFMRefInfo
    {
        Guid ReferenceGuid { get; }
        string ReferenceName { get; }
        long ReferenceElementId { get; }
    }

    public interface ISFMCommandHandler
    {
        CmdHandleResult CommandWillStart(int cmdID, Guid documentID, CmdExecutionType execType);
        void CommandEnded(int cmdID, Guid documentID, CmdExecutionType execType);
        void CommandFailed(int cmdID, Guid documentID, CmdExecutionType execType);
    }
}
