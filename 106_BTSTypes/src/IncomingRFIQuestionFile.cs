/*
 * Links one File to one IncomingRFIQuestion through two relationships, File_IncRFIQstnFls and
 * IncRfiQstn_IncRFIQstnFls, each with direction One. The wrapper derives from GetClass and
 * forwards its constructor arguments.
 */
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFIQuestionFile : BtsEntity
    {
        [RelatedClass("File_IncRFIQstnFls", "File", Direction.One)]
        public File File { get; set; }
        [RelatedClass("IncRfiQstn_IncRFIQstnFls", "IncRfiQstn", Direction.One)]
        public IncomingRFIQuestion Question { get; set; }
    }

    public class IncomingRfiQuestionFileClass : GetClass<IncomingRFIQuestionFile>, IIncomingRfiQuestionFileClass
    {
        public IncomingRfiQuestionFileClass(Client client, string className)
            : base(client, className)
        { }


    }
}
