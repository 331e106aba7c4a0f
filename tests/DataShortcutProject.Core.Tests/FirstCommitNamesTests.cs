/*
 * For each enum in the FirstCommit table, this splits the entry on spaces into name=value pairs
 * and builds each value from its number with Enum.ToObject. It then asserts that the name survives
 * ToString, Json.NET with StringEnumConverter (as a quoted string), and XmlSerializer (as element
 * text). A renamed or renumbered member makes at least one assert fail.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using CivilDataShortcut;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Xunit;

namespace DataShortcutProject.Core.Tests
{
    public class FirstCommitNamesTests
    {
        // Each enum that gained members since the first commit, with the first commit's members and values
        static readonly Dictionary<Type, string> FirstCommit = new Dictionary<Type, string>
        {
            { typeof(DataShortcutType), "Undefined=0 Alignments=1 PipeNetworks=2 PressurePipeNetworks=3 Profiles=4 Surfaces=5 ViewframeGroups=6 Corridors=7 SampleLineGroups=8" }
        };

        [Fact]
        public void EveryFirstCommitValueKeepsItsNameThroughToStringJsonAndXml()
        {
            foreach (var e in FirstCommit)
                foreach (string member in e.Value.Split(' '))
                {
                    string name = member.Split('=')[0];
                    // Parsing as long lets Enum.ToObject handle any underlying integer type. For
                    // example, "Surfaces=5" gives DataShortcutType value 5.
                    object value = Enum.ToObject(e.Key, long.Parse(member.Split('=')[1]));
                    Assert.Equal(name, value.ToString());
                    Assert.Equal("\"" + name + "\"", JsonConvert.SerializeObject(value, new StringEnumConverter()));
                    var xml = new StringWriter();
                    new XmlSerializer(e.Key).Serialize(xml, value);
                    Assert.Contains(">" + name + "<", xml.ToString());
                }
        }
    }
}
