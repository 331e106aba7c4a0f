namespace BRIRIBEX.Model.Enum
{
    public enum ServiceCommunicatorRequestType : int
    {
        CheckReact = 1,
        Cancel = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        Respond = 3,
        CancelConversation = 4
    }
}
