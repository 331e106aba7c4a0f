using System;
using System.Linq;
using Bentley.Deliverables.Gateway.Helpers;
using BRIRIBEX.Model.Enum;
using Xunit;
using AuditRecord = BTSTypes.Operations.GetAuditResponse.AuditRecord;
using AuditUser = BTSTypes.Operations.GetAuditResponse.User;

namespace Bentley.Deliverables.Gateway.Tests
{
    [Collection("deliverables services")]
    public class AuditTrailCollectorTests
    {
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
            var rows = new[]
            {
                Row(1, AuditOperationType.StartIssue, UserType.Default),
                Row(2, AuditOperationType.SubmitCoverLetter, UserType.CloudSystemUser),
                Row(3, AuditOperationType.ChangeIssueStatus, UserType.CloudSystemUser, "PackageIssue", @"{""IssueStatus"":3}"),
                Row(4, AuditOperationType.StartIssue, UserType.Default),
                Row(5, AuditOperationType.ChangeIssueStatus, UserType.CloudSystemUser, "PackageIssue", @"{""IssueStatus"":1}"),
            };

            DeliverablesServices.Start(); // the service container (loggers) is made once: with the services' addresses
            var records = AuditTrailCollector.CreateModel(new LogScope("tests").Start("audit"), rows, false, null).ToList();

            Assert.Equal(2, records.Count);
            Assert.Equal(new DateTime(2024, 5, 1, 10, 4, 0), records[0].TimeStamp);
            Assert.Equal("Operation start issue", records[0].Action);
            Assert.Equal("Operation canceled issue", records[0].Details);
            Assert.Equal(new DateTime(2024, 5, 1, 10, 1, 0), records[1].TimeStamp);
            Assert.Equal("Operation issue", records[1].Action);
            Assert.Contains("Ann", records[1].UserName);
        }

        [Fact]
        public void AnIssuedPackagesStatusIsWrittenByItsFirstCommitName()
        {
            var rows = new[]
            {
                Row(1, AuditOperationType.ChangeIssueStatus, UserType.CloudSystemUser, "PackageIssue", @"{""IssueStatus"":""IssuedAndReacted""}"),
                Row(2, AuditOperationType.ChangeIssueStatus, UserType.CloudSystemUser, "PackageIssue", @"{""IssueStatus"":2}"),
            };

            DeliverablesServices.Start();
            var records = AuditTrailCollector.CreateModel(new LogScope("tests").Start("audit"), rows, false, null).OrderBy(r => r.TimeStamp).ToList();

            Assert.Equal(new[] { "IssuedAndReacted", "BeingIssued" }, records.Select(r => r.Details));
        }
    }
}
