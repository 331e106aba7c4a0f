/*
 * Typed WSGSharp access class for OutgoingRFIQuestionAnswer that declares only a constructor,
 * which passes client and className to GetClass.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingRFIQuestionAnswerClass : GetClass<OutgoingRFIQuestionAnswer>, IOutgoingRFIQuestionAnswerClass
    {
        public OutgoingRFIQuestionAnswerClass(Client client, string className) : base(client, className)
        {
        }
    }
}
