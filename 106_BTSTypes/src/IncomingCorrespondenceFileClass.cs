using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// Typed access to the incoming correspondence file link class.
  /// </summary>
  public class IncomingCorrespondenceFileClass : GetClass<IncomingCorrespondenceFile>, IIncomingCorrespondenceFileClass
  {
    public IncomingCorrespondenceFileClass(Client client, string className)
      : base(client, className)
    {
    }
  }
}
