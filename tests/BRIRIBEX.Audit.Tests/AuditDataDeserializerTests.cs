/*
 * Checks that AuditDataDeserializer.Deserialize picks a record type from a name string and fills
 * it from JSON, and that names it does not map give a plain JObject. Enum fields in the JSON are
 * written as numbers taken from casts of the current enum values, so the tests follow those
 * values.
 */
using System;
using System.Linq;
using BRIRIBEX.Audit;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BRIRIBEX.Audit.Tests
{
    public class AuditDataDeserializerTests
    {
        [Fact]
        public void DeserializesRecordsOfBothMarkerNames()
        {
            // The payload nests a recipient list with a user object inside, and both enum fields
            // are numbers. The asserts check that the GUID string, the bool, the nested user and
            // the enum value all reach the typed record.
            var rfi = Assert.IsType<SendRFI>(AuditDataDeserializer.Deserialize("SendRFI",
                "{\"PackageId\":\"6f1c2a8e-0000-4000-8000-000000000001\",\"Success\":true," +
                "\"Recipients\":[{\"User\":{\"Email\":\"a@b.c\",\"UserType\":" + (int)UserType.System + "},\"Type\":" +
                (int)RFIRecipientType.Observer + "}]}"));
            Assert.Equal(new Guid("6f1c2a8e-0000-4000-8000-000000000001"), rfi.PackageId);
            Assert.True(rfi.Success);
            Assert.Equal("a@b.c", rfi.Recipients.Single().User.Email);
            Assert.Equal(RFIRecipientType.Observer, rfi.Recipients.Single().Type);

            // Only some fields are present, and the nested user has a first name and nothing else.
            var reaction = Assert.IsType<AnswerReaction>(AuditDataDeserializer.Deserialize("AnswerReaction",
                "{\"AnswerText\":\"ok\",\"Iteration\":2,\"ReactedByUser\":{\"FirstName\":\"Ann\"}}"));
            Assert.Equal("ok", reaction.AnswerText);
            Assert.Equal(2, reaction.Iteration);
            Assert.Equal("Ann", reaction.ReactedByUser.FirstName);
        }

        [Fact]
        public void UnknownOrUnmarkedTypeGivesGenericJson()
        {
            // A name with no record type gives a JObject instead of an exception.
            Assert.IsType<JObject>(AuditDataDeserializer.Deserialize("NoSuchRecord", "{\"Id\":1}"));
            // A name that looks like a record name still gives a JObject when the deserializer
            // does not map it.
            Assert.IsType<JObject>(AuditDataDeserializer.Deserialize("IncomingTransmittal", "{\"Name\":\"x\"}"));
        }
    }
}
