/*
 * Tests how audit rows become history records. AuditTrailCollector.CreateModel is expected to
 * merge the steps of an issue into one record and to describe what a saved draft changed.
 * TransmittalLibrary.GetPackageAuditTrail reads rows that the local deliverables service sends as
 * JSON. Row and ServiceRow build rows at a given minute for the same user, differing only in
 * operation, user type, data type and data. Each test calls DeliverablesServices.Start first, and
 * the class shares the "deliverables services" collection, so xUnit does not run it in parallel
 * with other classes in that collection.
 */
using System;
using System.Linq;
using Bentley.Deliverables.Gateway.Helpers;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Linq;
using Xunit;
using AuditRecord = BTSTypes.Operations.GetAuditResponse.AuditRecord;
using AuditUser = BTSTypes.Operations.GetAuditResponse.User;

namespace Bentley.Deliverables.Gateway.Tests
{
    [Collection("deliverables services")]
    public class AuditTrailCollectorTests
    {
        /// <summary>
        /// Times are UTC and differ only by minute, so the minute sets the rows' order; the data
        /// type defaults to "None" and the data to an empty JSON object.
        /// </summary>
        private static AuditRecord Row(int minute, AuditOperationType operation, UserType userType, string dataType = "None", string data = "{}") =>
            new AuditRecord
            {
                Time = new DateTime(2024, 5, 1, 10, minute, 0, DateTimeKind.Utc),
                OperationType = operation,
                UserInfo = new AuditUser { UserType = userType, FirstName = "Ann", LastName = "Lee", Email = "ann@example.test" },
                OperationDataType = dataType,
                OperationData = data
            };

        [Fact]
        public void TheStepsOfAnIssueMergeIntoOneRecordThatEndsIssuedOrCancelled()
        {
            // Two issues, each started by a person: the first is followed by a cover letter and a
            // status of 3, the second by a status of 1.
            var rows = new[]
            {
                Row(1, AuditOperationType.StartIssue, UserType.Person),
                Row(2, AuditOperationType.SubmitCoverLetter, UserType.System),
                Row(3, AuditOperationType.ChangeIssueStatus, UserType.System, "PackageIssue", @"{""IssueStatus"":3}"),
                Row(4, AuditOperationType.StartIssue, UserType.Person),
                Row(5, AuditOperationType.ChangeIssueStatus, UserType.System, "PackageIssue", @"{""IssueStatus"":1}"),
            };

            DeliverablesServices.Start(); // the service container (loggers) is made once: with the services' addresses
            var records = AuditTrailCollector.CreateModel(new LogScope("tests").Start("audit"), rows, false, null).ToList();

            // Records come newest first, and a merged record takes the time of its StartIssue row,
            // so minute 4 comes before minute 1.
            Assert.Equal(2, records.Count);
            // The expected DateTime has no Kind, and DateTime equality compares only ticks, so it
            // still matches the UTC time.
            Assert.Equal(new DateTime(2024, 5, 1, 10, 4, 0), records[0].TimeStamp);
            Assert.Equal("Operation start issue", records[0].Action);
            // The issue whose status row carries 1 is expected to end canceled, with the start
            // action kept; the one with 3 is expected to read "Operation issue".
            Assert.Equal("Operation canceled issue", records[0].Details);
            Assert.Equal(new DateTime(2024, 5, 1, 10, 1, 0), records[1].TimeStamp);
            Assert.Equal("Operation issue", records[1].Action);
            Assert.Contains("Ann", records[1].UserName);
        }

        /// <summary>An audit row as the deliverables service sends it: its user type and issue status by number.</summary>
        private static JObject ServiceRow(int minute, int userType, int issueStatus) =>
            new JObject
            {
                ["Time"] = new DateTime(2024, 5, 1, 10, minute, 0, DateTimeKind.Utc),
                ["OperationType"] = (int)AuditOperationType.ChangeIssueStatus,
                ["UserInfo"] = new JObject { ["UserType"] = userType, ["FirstName"] = "Ann", ["LastName"] = "Lee", ["Email"] = "ann@example.test" },
                ["OperationDataType"] = "PackageIssue",
                ["OperationData"] = @"{""IssueStatus"":" + issueStatus + "}"
            };

        [Fact]
        public void APackagesHistoryNamesThePersonAndTheSystemAndTheStatusesTheServiceSends()
        {
            DeliverablesServices.Start();
            var package = Guid.NewGuid();
            // The service answers the audit request of this package with these rows, keyed by the
            // package Guid as a string.
            DeliverablesServices.Audit[package.ToString()] = new JArray(
                ServiceRow(1, 2, 2),  // the system: being issued
                ServiceRow(2, 1, 5),  // a person: recalled
                ServiceRow(3, 2, 6)); // the system: issued and reacted

            var history = TransmittalLibrary.GetInstance().GetPackageAuditTrail(new LogScope("tests").Start("audit"),
                PackageId.Create(DeliverablesServices.ProjectKey, package), null).OrderBy(r => r.DateTime).ToList();

            // System rows are expected to be named "History system" and a person's row by the
            // first and last name.
            Assert.Equal(new[] { "History system", "Ann Lee", "History system" }, history.Select(r => r.User));
            Assert.Equal(new[] { "Status being issued", "Status recalled", "Status issued and reacted" }, history.Select(r => r.Details));
        }

        [Fact]
        public void ASavedDraftsHistoryTellsAnItemOfThePreviousVersionRemovedFromAnItemVersionRemoved()
        {
            const string first = @"{""Package"":{""Subject"":""Pumps""}}";
            // The second save changes two items, both with Action 2: one at Location 2 and one at
            // Location 1.
            const string second = @"{""Package"":{""Subject"":""Pumps""},""VersionedItemChanges"":[
                {""Name"":""Old.pdf"",""Location"":2,""Action"":2},{""Name"":""New.pdf"",""Location"":1,""Action"":2}]}";
            var rows = new[]
            {
                Row(1, AuditOperationType.SaveDraft, UserType.Person, "SaveDraft", first),
                Row(2, AuditOperationType.SaveDraft, UserType.Person, "SaveDraft", second),
            };

            DeliverablesServices.Start();
            var records = AuditTrailCollector.CreateModel(new LogScope("tests").Start("audit"), rows, false, null).ToList();

            // records[0] is the later save; Location 2 is expected to read as deleted items and
            // Location 1 as a removed item version.
            Assert.Contains("History items deleted: Old.pdf", records[0].Details);
            Assert.Contains("History item version removed: New.pdf", records[0].Details);
        }

        [Fact]
        public void AFirstRFIDraftSavedWithoutItsPackageIsToldInTheHistory()
        {
            // The data holds questions but no Package object; the record is still expected, told
            // as a new draft with the question text.
            var rows = new[] { Row(1, AuditOperationType.SaveDraft, UserType.Person, "SaveRFIDraft", @"{""QuestionsCreated"":[{""Text"":""Which pump?""}]}") };

            DeliverablesServices.Start();
            var record = AuditTrailCollector.CreateModel(new LogScope("tests").Start("audit"), rows, false, null).Single();

            Assert.Contains("History new draft", record.Details);
            Assert.Contains("Which pump?", record.Details);
        }
    }
}
