/*
 * Declares outgoing package creation on top of IClass<OutgoingPackage> in four overloads along two
 * axes. Create performs the operation and returns an OutgoingPackage, while CreateRequest only
 * builds an ICreateRequestMessage, and each exists with and without an outExpression. The optional
 * parameters are the same in all four, except that only the Create overloads end with an
 * authenticationToken.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageClass : IClass<OutgoingPackage>
    {
        /// <summary>
        /// Only repositoryId, name and projectId are required, so a call such as Create(repo, "Bid
        /// set", projectId) passes null for all fifteen later parameters. Acknowledge and response
        /// scheduling each take a due type, a date, a days-after-issue count and a reminder count,
        /// and nothing in this signature stops a caller from passing both a date and a day count.
        /// </summary>
        OutgoingPackage Create(string repositoryId,
            string name,
            Guid projectId,
            Guid? purposeTemplateId = null,
            string comment = null,
            DateTime? issueDueDate = null,
            int? issueReminderDaysBefore = null,
            ActiveDueDateType? acknowledgeDueType = null,
            DateTime? acknowledgeDueDate = null,
            int? acknowledgeDaysAfterIssue = null,
            int? acknowledgeReminderDaysBefore = null,
            ActiveDueDateType? responseDueType = null,
            DateTime? responseDueDate = null,
            int? responseDaysAfterIssue = null,
            int? responseReminderDaysBefore = null,
            Guid? projectItemAttributeTemplatesSetId = null,
            Guid? coverletterTemplate = null,
            string authenticationToken = null);

        /// <summary>
        /// outExpression is an expression tree, not a compiled delegate, so the implementation
        /// receives the lambda's structure, such as the members named in p =&gt; new { p.Name,
        /// p.ProjectId }.
        /// </summary>
        OutgoingPackage Create(string repositoryId,
            Expression<Func<OutgoingPackage, object>> outExpression,
            string name,
            Guid projectId,
            Guid? purposeTemplateId = null,
            string comment = null,
            DateTime? issueDueDate = null,
            int? issueReminderDaysBefore = null,
            ActiveDueDateType? acknowledgeDueType = null,
            DateTime? acknowledgeDueDate = null,
            int? acknowledgeDaysAfterIssue = null,
            int? acknowledgeReminderDaysBefore = null,
            ActiveDueDateType? responseDueType = null,
            DateTime? responseDueDate = null,
            int? responseDaysAfterIssue = null,
            int? responseReminderDaysBefore = null,
            Guid? projectItemAttributeTemplatesSetId = null,
            Guid? coverletterTemplate = null,
            string authenticationToken = null);

        /// <summary>
        /// Builds the creation as a message instead of performing it, so it takes no token; its
        /// fourteen optional parameters match Create one for one.
        /// </summary>
        ICreateRequestMessage<OutgoingPackage> CreateRequest(string repositoryId,
            string name,
            Guid projectId,
            Guid? purposeTemplateId = null,
            string comment = null,
            DateTime? issueDueDate = null,
            int? issueReminderDaysBefore = null,
            ActiveDueDateType? acknowledgeDueType = null,
            DateTime? acknowledgeDueDate = null,
            int? acknowledgeDaysAfterIssue = null,
            int? acknowledgeReminderDaysBefore = null,
            ActiveDueDateType? responseDueType = null,
            DateTime? responseDueDate = null,
            int? responseDaysAfterIssue = null,
            int? responseReminderDaysBefore = null,
            Guid? projectItemAttributeTemplatesSetId = null,
            Guid? coverletterTemplate = null);

        /// <summary>
        /// Message-building counterpart of the outExpression overload of Create, again without a
        /// token parameter.
        /// </summary>
        ICreateRequestMessage<OutgoingPackage> CreateRequest(string repositoryId,
            Expression<Func<OutgoingPackage, object>> outExpression,
            string name,
            Guid projectId,
            Guid? purposeTemplateId = null,
            string comment = null,
            DateTime? issueDueDate = null,
            int? issueReminderDaysBefore = null,
            ActiveDueDateType? acknowledgeDueType = null,
            DateTime? acknowledgeDueDate = null,
            int? acknowledgeDaysAfterIssue = null,
            int? acknowledgeReminderDaysBefore = null,
            ActiveDueDateType? responseDueType = null,
            DateTime? responseDueDate = null,
            int? responseDaysAfterIssue = null,
            int? responseReminderDaysBefore = null,
            Guid? projectItemAttributeTemplatesSetId = null,
            Guid? coverletterTemplate = null);
    }
}
