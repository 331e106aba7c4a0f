using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// Typed access to the incoming correspondence recipient entity class.
  /// </summary>
  public class IncomingCorrespondenceRecipientClass : GetClass<IncomingCorrespondenceRecipient>, IIncomingCorrespondenceRecipientClass
  {
    public IncomingCorrespondenceRecipientClass(Client client, string className)
      : base(client, className)
    {
    }
  }
}
