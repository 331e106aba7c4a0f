namespace WSGSharp
{
    /// <summary>
    /// Marks the request class of a WSG operation: created as an instance of the operation's class, it carries the
    /// operation's input and, as a related instance, its response.
    /// </summary>
    public interface IOperationRequest
    {
    }
}
