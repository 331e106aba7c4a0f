namespace BRIRIBEX.Model.Enum
{
    public enum ServiceCommunicatorRequestType : int
    {
        CheckReact = 1,
        Cancel = 2,

        // names that the transmittal service client (BTSTypes) uses
        Respond = CheckReact,
        CancelConversation = Cancel
    }
}
