/*
 * Links one File to one OutgoingCorrespondence. The Correspondence property uses the
 * OutCorr_OutCorrFls name that OutgoingCorrespondence.Files declares with direction Many. The
 * wrapper derives from GetClass.
 */
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingCorrespondenceFile : BtsEntity
    {
        [RelatedClass("File_OutCorrFls", "File", Direction.One)]
        public File File { get; set; }
        [RelatedClass("OutCorr_OutCorrFls", "OutCorr", Direction.One)]
        public OutgoingCorrespondence Correspondence { get; set; }
    }

    public class OutgoingCorrespondenceFileClass : GetClass<OutgoingCorrespondenceFile>, IOutgoingCorrespondenceFileClass
    {
        public OutgoingCorrespondenceFileClass(Client client, string className)
            : base(client, className)
        { }
    }
}
