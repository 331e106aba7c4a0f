using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// Typed access to the incoming correspondence entity class.
  /// </summary>
  public class IncomingCorrespondenceClass : Class<IncomingCorrespondence>, IIncomingCorrespondenceClass
  {
    public IncomingCorrespondenceClass(Client client, string className)
      : base(client, className)
    {
    }
  }
}
