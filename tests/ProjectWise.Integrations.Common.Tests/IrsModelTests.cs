/*
 * Checks the JSON round trip of the IRS instance model and the parsing of issue indicator strings.
 * An issue instance is built from a property dictionary, wrapped with a relation, written with
 * AsJson, and read back through JavaScriptSerializer as an InstanceWrapper. The indicator tests
 * parse strings of the form "/type?key=value&...", change fields, and check that ToString writes a
 * string that parses back to the same values.
 */
using System.Collections.Generic;
using System.Web.Script.Serialization;
using ProjectWise.Integrations.Common.IRS;
using Xunit;

namespace ProjectWise.Integrations.Common.Tests
{
    public class IrsModelTests
    {
        [Fact]
        public void InstanceWithRelationsGoesToAndFromJson()
        {
            // After the round trip, the "id" entry (the integer 7) reads back as the instance id
            // "7".
            var issue = Instance.FromPropertiesWithId("Issue", "Issues", new Dictionary<string, object> { { "id", 7 }, { "Subject", "Leak" } });
            var withRelations = InstanceWithRelations.FromInstance(issue);
            withRelations.relationshipInstances.Add(new Relation
            {
                schemaName = "Issues",
                className = "IssueHasAttachment",
                direction = "forward",
                relatedInstance = new InstanceMoniker { instanceId = "42", className = "Attachment", schemaName = "Issues" }
            });

            // The wrapped instance sits under "instance" and the relations sit under
            // "relationshipInstances", so the same text can be deserialized as an InstanceWrapper.
            string json = withRelations.AsJson();
            Assert.StartsWith("{\"instance\":{", json);
            Assert.Contains("\"relationshipInstances\":[{", json);
            Assert.Contains("\"instanceId\":\"42\"", json);

            var back = new JavaScriptSerializer().Deserialize<InstanceWrapper>(json).instance;
            Assert.Equal("7", back.instanceId);
            Assert.Equal("Issue", back.className);
            Assert.Equal("Leak", back.properties["Subject"]);
            // IsIssue is true when it is given the instance's own class name.
            Assert.True(back.IsIssue("Issue"));
        }

        [Fact]
        public void ModelIssueIndicatorParsesTypeAndParameters()
        {
            // In this form the ids are in the ElementIds parameter, separated by spaces. The plain
            // "/file" form uses ElementId separated by semicolons.
            string text = "/iModel?FileName=a.dgn&ElementIds=0x1 0x2&modelName=Default";
            Assert.True(ModelIssueIndicator.Is(text));
            // Is decides by the type before "?", so a "/file" string is not a model indicator.
            Assert.False(ModelIssueIndicator.Is("/file?FileName=a.dgn"));

            var indicator = new ModelIssueIndicator(text);
            Assert.Equal("/iModel", indicator.Type);
            Assert.Equal("a.dgn", indicator.FileName);
            Assert.Equal(new List<string> { "0x1", "0x2" }, indicator.ElementId);
            Assert.Equal("Default", indicator.ModelName);
            // A parameter that is absent from the string reads as null.
            Assert.Null(indicator.BridgeType);

            indicator.ElementId = new List<string> { "0x3", "0x4" };
            // ToString keeps the parameter order of the parsed string and writes the new ids
            // joined by one space.
            Assert.Equal("/iModel?FileName=a.dgn&ElementIds=0x3 0x4&modelName=Default", indicator.ToString());
            Assert.Equal(new List<string> { "0x3", "0x4" }, new ModelIssueIndicator(indicator.ToString()).ElementId);
        }

        [Fact]
        public void PlainIndicatorSplitsElementIdsOnSemicolons()
        {
            var indicator = new IssueIndicatorBase("/file?FileName=a.dgn&ElementId=1;2");
            Assert.Equal(new List<string> { "1", "2" }, indicator.ElementId);
            // Without an ElementId parameter the list is empty, not null.
            Assert.Empty(new IssueIndicatorBase("/file?FileName=a.dgn").ElementId);
        }

        [Fact]
        public void IndicatorKeepsAFileNameHoldingAnAmpersand()
        {
            var indicator = new IssueIndicatorBase("/file?FileName=a.dgn&ElementId=1;2");
            // The ampersand would split the query. The round trip shows that ToString writes the
            // name so that parsing restores it whole, with the ids kept.
            indicator.FileName = "Pumps & Valves.dgn";

            var back = new IssueIndicatorBase(indicator.ToString());
            Assert.Equal("Pumps & Valves.dgn", back.FileName);
            Assert.Equal(new List<string> { "1", "2" }, back.ElementId);
        }
    }
}
