/*
 * Checks that each enum member listed in FirstCommit still has its listed name for its listed
 * value. Each "Name=value" pair is split and turned into the enum value with Enum.ToObject. The
 * name is then compared three ways: through ToString, through Newtonsoft's StringEnumConverter,
 * and through the element text that XmlSerializer writes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using PwdiProject;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Xunit;

namespace PwdiProject.Tests
{
    public class FirstCommitNamesTests
    {
        // Each enum that gained members since the first commit, with the first commit's members and values
        static readonly Dictionary<Type, string> FirstCommit = new Dictionary<Type, string>
        {
            { typeof(MappingType), "DocumentToEnvironment=1 ProjectToDocument=2" },
            { typeof(RepositoryType), "Local=1 PW=2 RevitServer=3 A360=4 ProjectShare=5" },
            { typeof(Suitability), "Undefined=0 SO=1 S1=2 S2=3 S3=4 S4=5 D1=6 D2=7 D3=8 D4=9 A=10 B=11 C=12 AB=13" },
            { typeof(Phase), "Undefined=0 WorkInProgress=1 Shared=2 Published=3 Archive=4" },
            { typeof(InformationType), "Undefined=0 Drawing=1 Model3D=2 Model2D=3 ModelRender=4 Visualisation=5 ScheduleOrTable=6 Specification=7 BillOfQuantity=8 StructurelCalculation=9" },
            { typeof(Role), "Architect=1 Building_Surveyor=2 Civil_Engineer=3 Drainage_Highways_Engineer=4 Electrical_Engineer=5 Facilities_Manager=6 Geographical_and_Land_Surveyor=7 Heating_and_Ventilation_Designer=8 Interior_Designer=9 Client=10 Landscape_Architect=11 Mechanical_Engineer=12 Public_Health_Engineer=13 Quantity_Surveyor=14 Structural_Engineer=15 Town_and_Country_Planner=16 Contractor=17 Subcontractor=18 Specialist_Designer=19 General=20" },
            { typeof(DisciplineType), "Undefined=0 Architecture=1 Structure=2 Mechanical=3 Electrical=4 Other=5" },
            { typeof(FolderRole), "Undefined=0 WorkingFolder=1 PublishFolder=2 StandardsFolder=3 BackupFolder=4 ExternalContent=5 ETransmitFolder=6 FamilyPublishFolder=7 FamilySourceFolder=8" }
        };

        [Fact]
        public void EveryFirstCommitValueKeepsItsNameThroughToStringJsonAndXml()
        {
            foreach (var e in FirstCommit)
                foreach (string member in e.Value.Split(' '))
                {
                    string name = member.Split('=')[0];
                    // Parsing as long and using Enum.ToObject works for any integer type
                    // underlying the enum. For example, "S2=3" gives the Suitability with value 3,
                    // which must print as "S2".
                    object value = Enum.ToObject(e.Key, long.Parse(member.Split('=')[1]));
                    Assert.Equal(name, value.ToString());
                    // With StringEnumConverter, the value is written as its name in quotes, for
                    // example "\"S2\"".
                    Assert.Equal("\"" + name + "\"", JsonConvert.SerializeObject(value, new StringEnumConverter()));
                    var xml = new StringWriter();
                    // XmlSerializer writes an enum value as element text, so the name appears
                    // between ">" and "<".
                    new XmlSerializer(e.Key).Serialize(xml, value);
                    Assert.Contains(">" + name + "<", xml.ToString());
                }
        }
    }
}
