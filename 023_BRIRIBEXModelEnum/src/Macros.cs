/*
 * Defines the placeholder tokens that text templates can contain, each a readable phrase in
 * braces, as string constants. The class holds no state and performs no substitution; it only
 * names the tokens. Because these are const fields, other assemblies compile the literal text into
 * themselves, so a change to a token's text reaches them only after they are rebuilt.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    public static class Macros
    {
        public const string ProjectName = "{Project name}";

        public const string ProjectId = "{Project ID}";

        public const string ProjectNumber = "{Project number}";

        /// <summary>
        /// Constants prefixed Tr hold package tokens, although TrPurpose's text speaks of a
        /// transmittal purpose rather than a package purpose.
        /// </summary>
        public const string TrSubject = "{Package subject}";

        public const string TrId = "{Package ID}";

        public const string TrPurpose = "{Transmittal purpose}";

        public const string CorrName = "{Correspondence name}";

        public const string Question = "{RFI question}";

        public const string Comment = "{Package comment}";

        public const string NoOfDocs = "{Number of documents}";

        /// <summary>
        /// Three due-date tokens, one each for acknowledgement, response and issue; they are
        /// distinct strings, not one parameterized token.
        /// </summary>
        public const string AckDueDate = "{Acknowledgement due date}";

        public const string ResponseDueDate = "{Response due date}";

        public const string IssueDueDate = "{Issue due date}";

        /// <summary>
        /// Marked obsolete without the error flag, so referencing it compiles with only a warning;
        /// its text differs from PackageUrlPortalAndPwe's, so the two constants are not
        /// interchangeable strings.
        /// </summary>
        [Obsolete("TrPortalUrl is obsolete. Use PackageUrlPortalAndPwe instead.")]
        public const string TrPortalUrl = "{Package URL}";
        
        public const string PackageUrlPortalAndPwe = "{Package URL - Portal + PWE}";

        /// <summary>
        /// This is the only project-level URL token; the package URL variants sit around it.
        /// </summary>
        public const string PrPortalUrl = "{Project URL}";
      
        /// <summary>
        /// Also obsolete with a warning only; PackageUrlPortalOnly carries different text, so
        /// swapping one constant for the other changes the token emitted.
        /// </summary>
        [Obsolete("PackageWebUrl is obsolete. Use PackageUrlPortalOnly instead.")]
        public const string PackageWebUrl = "{Package WEB URL}";
        public const string PackageUrlPortalOnly = "{Package URL - Portal only}";
        /// <summary>
        /// Together with the two above, the package URL comes in three variants, told apart by the
        /// suffix after the dash.
        /// </summary>
        public const string PackagePweUrl = "{Package URL - PWE only}";

        public const string InvitationUrl = "{Invitation URL}";

        public const string ReviewerName = "{Reviewer's name}";

        /// <summary>
        /// The Ext-prefixed recipient tokens and the Participant tokens below have texts of their
        /// own, so the two families share no strings.
        /// </summary>
        public const string ExtParticipantsEmail = "{Recipient's email}";

        public const string ExtParticipantName = "{Recipient's name}";

        public const string ExtParticipantOrganization = "{Recipient's organization}";

        public const string ParticipantsEmail = "{Participant's email}";

        public const string ParticipantName = "{Participant's name}";

        public const string DraftRevComment = "{Draft review comment}";

        public const string DraftRejComment = "{Draft rejection comment}";

        public const string RecallComment = "{Recall comment}";

        public const string RejectComment = "{Reject comment}";

        /// <summary>
        /// Sender and approval tokens; ApprovalComment's text names an approval rejection comment.
        /// </summary>
        public const string SendersName = "{Sender's name}";
        public const string ApproverName = "{Approver's name}";
        public const string ApprovalRequestorName = "{Approval requestor's name}";
        public const string ApprovalRequestComment = "{Approval request comment}";
        public const string ApprovalComment = "{Approval rejection comment}";

        public const string SendersEmail = "{Sender's email}";

        public const string RecallersName = "{Recaller's name}";

        public const string RejectorsName = "{Rejector's name}";

        /// <summary>
        /// The ratio tokens vary in capitalization, for example "Revise and Resubmit documents
        /// ratio" against "Approved Documents Ratio", so each text must be used exactly as written.
        /// </summary>
        public const string RejectedDocumentsRatio = "{Rejected Documents Ratio}";

        public const string ReviseAndResubmidDocumentsRatio = "{Revise and Resubmit documents ratio}";

        public const string ApprovedDocumentsRatio = "{Approved Documents Ratio}";

        public const string ApprovedWithCommentsDocumentsRatio = "{Approved With Comments Documents Ratio}";

        public const string WillNotRespondDocumentsRatio = "{Will Not Respond Documents Ratio}";

        /// <summary>
        /// This is the only token that contains a slash; the constant spans two lines but is a
        /// single literal.
        /// </summary>
        public const string RejectedApprovedWithCommentsDocumentsRatio =
            "{Rejected/Approved With Comments Documents Ratio}";

        /// <summary>
        /// Sharing tokens for the sharer, the link recipient and an added message.
        /// </summary>
        public const string SharedByName = "{Sharer's name}";

        public const string SharedToName = "{Package link recipient name}";

        public const string ShareMessage = "{Additional message}";

        public const string TrItemResponseSummary = "{Response summary}";

        public const string DocumentLinks = "{Document links}";

        #region First rec's info

        /// <summary>
        /// Named recipient tokens come in four numbered slots, 1 to 4, and this class has no
        /// constant for a fifth recipient.
        /// </summary>
        public const string FirstRecName = "{1 recipient's name}";

        public const string FirstRecEmailAdress = "{1 recipient's email}";

        #endregion

        #region Second rec's info

        public const string SecondRecName = "{2 recipient's name}";

        public const string SecondRecEmailAdress = "{2 recipient's email}";

        #endregion

        #region Third rec's info

        public const string ThirdRecName = "{3 recipient's name}";

        public const string ThirdRecEmailAdress = "{3 recipient's email}";

        #endregion

        #region Fourth rec's info

        public const string FourthRecName = "{4 recipient's name}";

        public const string FourthRecEmailAdress = "{4 recipient's email}";

        #endregion

        #region Additional Reviewers

        #region First rec's info

        /// <summary>
        /// The same four-slot layout repeats for additional reviewers here and for additional
        /// responders below, each with its own token texts.
        /// </summary>
        public const string AddRevFirstRecName = "{1 additional reviewer's name}";

        public const string AddRevFirstRecEmailAdress = "{1 additional reviewer's email}";

        #endregion

        #region Second rec's info

        public const string AddRevSecondRecName = "{2 additional reviewer's name}";

        public const string AddRevSecondRecEmailAdress = "{2 additional reviewer's email}";

        #endregion

        #region Third rec's info

        public const string AddRevThirdRecName = "{3 additional reviewer's name}";

        public const string AddRevThirdRecEmailAdress = "{3 additional reviewer's email}";

        #endregion

        #region Fourrth rec's info

        public const string AddRevFourthRecName = "{4 additional reviewer's name}";

        public const string AddRevFourthRecEmailAdress = "{4 additional reviewer's email}";

        #endregion

        #endregion

        #region Itemresponder

        #region First rec's info

        public const string AddRespFirstRecName = "{1 additional responder's name}";

        public const string AddRespFirstRecEmailAdress = "{1 additional responder's email}";

        #endregion

        #region Second rec's info

        public const string AddRespSecondRecName = "{2 additional responder's name}";

        public const string AddRespSecondRecEmailAdress = "{2 additional responder's email}";

        #endregion

        #region Third rec's info

        public const string AddRespThirdRecName = "{3 additional responder's name}";

        public const string AddRespThirdRecEmailAdress = "{3 additional responder's email}";

        #endregion

        #region Fourrth rec's info

        public const string AddRespFourthRecName = "{4 additional responder's name}";

        public const string AddRespFourthRecEmailAdress = "{4 additional responder's email}";

        #endregion

        #endregion

        public const string IssuersName = "{Issuer's name}";

        public const string IssuersCompany = "{Issuer's company}";

        /// <summary>
        /// Its text reads Issuer's Package ID, even though the constant is named IssuersSourceCode.
        /// </summary>
        public const string IssuersSourceCode = "{Issuer's Package ID}";

        public const string AuthorsName = "{Author's name}";

        public const string IssuersEmail = "{Issuer's email}";

        public const string FailureReason = "{Failure reason}";

        // for RFI
        public const string Answer = "{RFI response}";

        // for RFI
        public const string Reaction = "{RFI reaction}";

        public const string To = "{RFI main recipient}";

        public const string Cc = "{RFI CC}";

        /// <summary>
        /// Unnumbered counterparts of the slot tokens, each naming a single additional reviewer or
        /// responder.
        /// </summary>
        public const string AddReviewerName = "{Additional reviewer's name}";

        public const string AddResponderName = "{Additional responder's name}";

        /// <summary>
        /// Stands for a whole list of contributing additional responders rather than a single
        /// value.
        /// </summary>
        public const string ConsolidatorRespondersBlock = "{List of contributing additional responders}";

        public const string AddReviewerEmail = "{Additional reviewer's email}";

        /// <summary>
        /// Requester tokens come in Info, Name and Email forms for both review requests and
        /// response requests, six constants in all.
        /// </summary>
        public const string AddRequesterInfo = "{Review requester's info}";

        public const string AddRequesterName = "{Review requester's name}";

        public const string AddRespRequesterInfo = "{Response requester's info}";

        public const string AddRespRequesterName = "{Response requester's name}";

        public const string AddRequesterEmail = "{Review requester's email}";

        public const string AddRespRequesterEmail = "{Response requester's email}";

        /// <summary>
        /// Due date, comment and document tokens for additional review and response requests close
        /// the list.
        /// </summary>
        public const string AddReviewDueDate = "{Additional review due date}";

        public const string AddResponseDueDate = "{Additional response due date}";

        public const string AddReviewComment = "{Additional review comment}";

        public const string AddRespComment = "{Additional response request comment}";

        public const string AddReviewItem = "{Additional review document}";
    }
}
