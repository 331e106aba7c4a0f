/*
 * Keeps enum members' names and numbers fixed: for each listed enum, every "Name=Value" pair must
 * still give that name from ToString, from Json.NET with StringEnumConverter, and from
 * XmlSerializer. Renaming, renumbering or re-labelling a listed member through serializer
 * attributes fails the test. Members not in the table are not checked. The table is parsed at
 * runtime from space-separated items.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Xunit;

namespace BRIRIBEX.Model.Enum.Tests
{
    public class FirstCommitNamesTests
    {
        // Each enum that gained members since the first commit, with the first commit's members and values
        static readonly Dictionary<Type, string> FirstCommit = new Dictionary<Type, string>
        {
            { typeof(ActiveDueDateType), "ConcreteDate=1 DaysCountAfterIssue=2" },
            { typeof(AdvisoryAnswerStatus), "Answered=1 Pending=2" },
            { typeof(AssetWiseConfigurationEntityType), "Unknown=0 Project=1 IncomingRfi=2 OutgoingRfi=3" },
            { typeof(AttributeDataType), "Boolean=1 DateTime=2 Double=3 Integer=4 String=5 FileSize=6 EBDocument=7 EBLocation=8 EBProject=9 EBTag=10 ValueWithJustification=11 Version=12" },
            { typeof(AuditOperationType), "Unknown=0 SaveDraft=1 SaveRfiDraft=2 DeleteDraft=3 SendForReview=4 RejectReview=5 SubmitCoverLetter=6 SubmitCompressedContent=7 ChangeIssueStatus=8 StartIssue=9 CancellingIssue=10 CanceledIssue=11 CancelIssueFailed=12 DraftToIssuedPackage=13 SendPackage=14 ReceivePackageAcknowledge=15 ReceiveIncomingPackage=16 CreateDraft=17 CreateRfiDraft=18 RejectPackage=19 RecallPackage=20 AddAdditionalReviewers=21 RemoveAdditionalReviewers=22 AddAnswerAdvisors=23 RemoveAnswerAdvisors=24 ForwardRfi=25 AnswerRfiQuestion=26 AdvisoryAnswer=27 AcceptRfiAnswer=28 RejectRfiAnswer=29 SavedRfiAnswer=30 Respond=31 AdditionalReviewerRespond=32 FinalResponse=33 SaveResponse=34 Archive=35 Unarchive=36 UnlockResponse=37 DownloadResponse=38 DownloadContents=39 DownloadRFIQuestionFile=40 DownloadRFIAnswerFile=41 ImportContents=42 ImportResponses=43 ReceivePackageAcknowledgeSent=44 ReceivePackageAcknowledgeFailed=45 InviteAcceptedByRecipient=46 InviteRejectedByRecipient=47 InviteDeletedBySender=48 NewInviteSentToRecipient=49 ForwardPackage=50 DelegateRespond=51 DelegateAnswer=52 RecipientDelegated=53 RejectRfiAnswerReview=54 AcceptRfiAnswerReview=55 RequestRfiAnswerReview=56 CancelRfiAnswerReview=57 CreateCorrDraft=58 SaveCorrDraft=59 SendCorrResponse=60 ReceiveCorrResponse=61 SendLinkViaEmail=62 DownloadCorrQuestionFile=63 DownloadCorrAnswerFile=64" },
            { typeof(BackgroundProcessState), "Initial=1 InProgress=2 Done=4 Success=8 Canceled=16" },
            { typeof(CompressType), "PackageDocumentsFile=1 PackageResponsesFile=2" },
            { typeof(ConfidentialPackageAccess), "NotConfidential=0 ConfidentialAccessible=1 ConfidentialNotAccessible=2" },
            { typeof(CopyAction), "None=0 Overwrite=1" },
            { typeof(CopyActionMergeable), "None=0 Overwrite=1 Merge=2" },
            { typeof(DraftReviewState), "None=0 SentForReview=1 ReceivedForReview=2 Rejected=3 Accepted=4" },
            { typeof(FileSourceType), "Internal=0 BcExternal=1 ProjectWiseExternal=2 DocumentServiceExternal=3 Other=21" },
            { typeof(FileSystemAttributeType), "None=0 FileName=1 FileSize=2 UploadTime=3" },
            { typeof(IssueRequestType), "StartIssue=1 CheckStatus=2 CancelIssuing=3 TaskResponse=4" },
            { typeof(IssueStatus), "NotIssued=1 BeingIssued=2 Issued=3 SentForReview=4 Recalled=5 IssuedAndReacted=6 ReceivedForReview=7" },
            { typeof(IssueTaskType), "DataValidation=0 ProcessingExternalFiles=1 CoverLetterGeneration=2 WaitingForConfirmation=3 CoverLetterRegeneration=4 Compression=5 Sending=6 RecipientsValidation=7" },
            { typeof(LastAnswerStatus), "Accepted=1 Rejected=2 Sent=3 PreliminaryAccepted=4 PreliminaryRejected=5 PreliminarySent=6" },
            { typeof(PackageFileType), "CoverLetter=0 PackageDocumentsFile=1 PackageResponsesFile=2" },
            { typeof(PackageFolderType), "Root=1 UserCreated=2 ReferencesRoot=3 References=4" },
            { typeof(PackageItemAttributeTemplatesSetType), "Unknown=0 TransmittalDocumentPropertyTemplateSet=1 RfiPropertyTemplateSet=2 RfiRecipientAnswerPropertyTemplateSet=3 CorrPackagePropertyTemplateSet=4 CorrResponsePropertyTemplateSet=5" },
            { typeof(PackageItemType), "Document=1 Reference=2 CoverLeter=3" },
            { typeof(PackageQuestionAnswerReactionType), "Accepted=1 Rejected=2" },
            { typeof(PackageQuestionAnswerType), "Preliminary=1 Normal=2" },
            { typeof(PackageQuestionPriority), "High=1 Medium=2 Low=3" },
            { typeof(PackageStateFilterType), "None=0 Archived=1 NotArchived=2" },
            { typeof(PackageType), "Transmittal=1 RFI=2 Correspondence=3" },
            { typeof(PackagesFilter), "AllExceptArchived=1 AssignedToMe=2 AllWithArchived=3 Completed=4" },
            { typeof(ProjectLinkInviteResolution), "Accepted=1 Overdue=2 Rejected=3 Cancelled=4" },
            { typeof(ProjectLinkStatus), "Pending=0 Accepted=1 Overdue=2 Rejected=3 Deleted=4 AcceptedJoined=5" },
            { typeof(ProjectNumberingSettingType), "Transmittal=1 Submittal=2 OutgoingRFI=3 IncomingRFI=4 OutgoingCorr=5" },
            { typeof(ProjectParticipantRole), "ProjectManager=1 DocumentController=2 TeamMember=3" },
            { typeof(RFIRecipientType), "Responder=1 Observer=2" },
            { typeof(ResponseType), "Pending=0 Approved=1 ApprovedWithComments=2 ReviseResubmit=3 Rejected=4 WillNotRespond=5 CommentOnly=6 NoResponseRequired=7" },
            { typeof(ServiceCommunicatorRequestType), "CheckReact=1 Cancel=2" },
            { typeof(UserType), "Person=1 System=2" },
            { typeof(XfdfContainerType), "NotSet=0 Transmittal=1 Submittal=2" },
            { typeof(XfdfItemType), "NotSet=0 IncomingPackageItem=1 OutgoingPackageItem=2" }
        };

        [Fact]
        public void EveryFirstCommitValueKeepsItsNameThroughToStringJsonAndXml()
        {
            // Items are split on single spaces, so a doubled or trailing space would give an empty
            // item that fails on the next lines.
            foreach (var e in FirstCommit)
                foreach (string member in e.Value.Split(' '))
                {
                    string name = member.Split('=')[0];
                    // ToObject takes the number as a long, so it works for any underlying enum
                    // type. For example "Done=4" gives BackgroundProcessState value 4.
                    object value = System.Enum.ToObject(e.Key, long.Parse(member.Split('=')[1]));
                    // If no member holds the value, ToString gives its digits. If another member
                    // shares the value, ToString may give that member's name. Either way the names
                    // differ and the test fails.
                    Assert.Equal(name, value.ToString());
                    // StringEnumConverter writes the member name in quotes, for example
                    // "Observer". It uses an EnumMember name when one is set, so such a rename is
                    // caught here.
                    Assert.Equal("\"" + name + "\"", JsonConvert.SerializeObject(value, new StringEnumConverter()));
                    var xml = new StringWriter();
                    // A fresh serializer for the enum type writes the value as the text of one
                    // element, and it applies any XmlEnum name.
                    new XmlSerializer(e.Key).Serialize(xml, value);
                    // The name must stand alone between the element's tags, so a partial match
                    // such as a longer name containing it is not accepted.
                    Assert.Contains(">" + name + "<", xml.ToString());
                }
        }
    }
}
