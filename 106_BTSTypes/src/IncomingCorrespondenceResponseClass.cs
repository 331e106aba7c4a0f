using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// Typed access to the incoming correspondence response entity class.
  /// </summary>
  public class IncomingCorrespondenceResponseClass : GetClass<IncomingCorrespondenceResponse>, IIncomingCorrespondenceResponseClass
  {
    public IncomingCorrespondenceResponseClass(Client client, string className)
      : base(client, className)
    {
    }
  }
}
