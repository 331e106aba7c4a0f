/*
 * For every enum in the table, this test checks that each member value from the table still
 * carries its listed name. It checks the name through ToString, Newtonsoft's StringEnumConverter
 * and XmlSerializer. Members missing from the table are not checked.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using DmsApi;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Xunit;

namespace DmsApi.Tests
{
    public class FirstCommitNamesTests
    {
        // Each enum that gained members since the first commit, with the first commit's members and values
        static readonly Dictionary<Type, string> FirstCommit = new Dictionary<Type, string>
        {
            { typeof(CloseDialogResult), "Cancel=0 Checkin=1 Free=2 UpdateServerCopy=3 Failed=4 LeaveCheckedOut=5" },
            { typeof(CloseDocumentMode), "ForceCheckin=0 ForceLeaveCopy=1 ForceSilent=2 Default=3" },
            { typeof(DmsDialogResult), "OK=0 Cancel=1 FromDisk=2 Failed=3 NotConnected=4 Deferred=5" },
            { typeof(DocumentUsageType), "NotUsed=0 UsedForRead=1 UsedForWrite=2" },
            { typeof(OpenDocumentMode), "Default=0 ReadOnly=1 ReadWrite=2 RefreshCopy=4 NoReferencesFetch=8 NoFetchIfOpened=16 NoUpdateReferenceVersionsOnFetch=32 NoProgressOnFetch=64" },
            { typeof(ReferenceTypes), "None=0 Attachment=1 Overlay=2 Image=3 DWF_Underlay=4 DGN_Underlay=5 Datalink=6 Sheet=7 AttachmentShort=8 AttachmentDepth1=9 OverlayShort=10" },
            { typeof(UpdateDocumentFlags), "Default=0 DoNotFetchReferences=1 NoProgressBarOnFetch=2 NoUpdateReferenceVersionsOnFetch=3" }
        };

        [Fact]
        public void EveryFirstCommitValueKeepsItsNameThroughToStringJsonAndXml()
        {
            foreach (var e in FirstCommit)
                foreach (string member in e.Value.Split(' '))
                {
                    string name = member.Split('=')[0];
                    object value = Enum.ToObject(e.Key, long.Parse(member.Split('=')[1]));
                    Assert.Equal(name, value.ToString());
                    // StringEnumConverter writes an enum as its name in a JSON string, for example
                    // "ReadOnly" with the quotes.
                    Assert.Equal("\"" + name + "\"", JsonConvert.SerializeObject(value, new StringEnumConverter()));
                    var xml = new StringWriter();
                    // XmlSerializer writes the enum as the text of the root element, so the name
                    // appears between a > and a <.
                    new XmlSerializer(e.Key).Serialize(xml, value);
                    Assert.Contains(">" + name + "<", xml.ToString());
                }
        }
    }
}
