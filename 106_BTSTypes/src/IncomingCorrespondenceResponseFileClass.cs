/*
 * Gives typed access to these response-file links by handing the client and class name straight to
 * the GetClass base.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingCorrespondenceResponseFileClass : GetClass<IncomingCorrespondenceResponseFile>,
        IIncomingCorrespondenceResponseFileClass
    {
        public IncomingCorrespondenceResponseFileClass(Client client, string className) : base(client, className)
        {
        }
    }
}
