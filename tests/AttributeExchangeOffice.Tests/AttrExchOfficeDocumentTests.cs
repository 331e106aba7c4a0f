/*
 * Round-trip tests for AttrExchOfficeDocument over fresh Word, Excel and PowerPoint packages. Each
 * test builds a file with NewFile, opens it with a mode argument (1 to write, 0 to read only,
 * where AddAttribute is refused), changes attributes, closes it, and reopens it to read what was
 * stored. All calls go through reflection helpers. Call finds the method on the object's
 * Interop.AttributeExchangeOffice interfaces, Items walks the Begin/End iterator collections, and
 * Values and SetValue look attributes up by class and name. Each test deletes its file at the end.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using AttributeExchangeOffice;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
using Xunit;

namespace AttributeExchangeOffice.Tests
{
    public class AttrExchOfficeDocumentTests
    {
        const string Docx = "application/vnd.openxmlformats-officedocument.wordprocessingml.document";
        const string Xlsx = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
        const string Pptx = "application/vnd.openxmlformats-officedocument.presentationml.presentation";

        /// <summary>
        /// Builds the smallest valid package of the given type, with an empty extended-properties
        /// part, at a GUID-named temp path. The path has no extension, so the type is told to the
        /// code under test only by the mime argument. Any mime other than Docx or Xlsx makes a
        /// presentation.
        /// </summary>
        static string NewFile(string mime)
        {
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            OpenXmlPackage package;
            if (mime == Docx)
            {
                var doc = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document);
                doc.AddMainDocumentPart().Document = new Document(new Body());
                package = doc;
            }
            else if (mime == Xlsx)
            {
                var doc = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook);
                doc.AddWorkbookPart().Workbook = new Workbook(new Sheets());
                package = doc;
            }
            else
            {
                var doc = PresentationDocument.Create(path, PresentationDocumentType.Presentation);
                doc.AddPresentationPart().Presentation = new Presentation();
                package = doc;
            }
            // The add method is called on the concrete package type, so the pattern tests pick the
            // right one of the three.
            ExtendedFilePropertiesPart ext = package is WordprocessingDocument w ? w.AddExtendedFilePropertiesPart()
                : package is SpreadsheetDocument s ? s.AddExtendedFilePropertiesPart()
                : ((PresentationDocument)package).AddExtendedFilePropertiesPart();
            ext.Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
            package.Dispose();
            // The caller owns the returned file and deletes it.
            return path;
        }

        // The interop interfaces are embedded types (NoPIA) that only the COM host sees by name:
        // the test calls through them as it does, by reflection.
        static readonly Assembly Office = typeof(AttrExchOfficeDocument).Assembly;

        /// <summary>
        /// If several interfaces declare the method, the first one found is used; if none does,
        /// First throws. Invoke wraps any exception thrown by the method, so the inner one is
        /// rethrown for Assert.Throws to see its real type, for example ArgumentException.
        /// </summary>
        static object Call(object target, string name, params object[] args)
        {
            var method = target.GetType().GetInterfaces()
                .Where(i => i.Namespace == "Interop.AttributeExchangeOffice")
                .Select(i => i.GetMethod(name)).First(m => m != null);
            try { return method.Invoke(target, args); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        static object Type(string name)
        {
            // The enum value is the name with a prefix added, so "Int" gives AttributeTypeInt.
            return Enum.Parse(Office.GetType("Interop.AttributeExchangeOffice.AttributeType"), "AttributeType" + name);
        }

        /// <summary>
        /// The loop runs while Compare returns 0, so 0 means the iterator has not yet reached End.
        /// The same iterator object is yielded each time and then moved by Next, so callers must
        /// read it before asking for the next item, as ToDictionary and First do.
        /// </summary>
        static IEnumerable<object> Items(object collection)
        {
            var end = Call(collection, "End");
            for (var it = Call(collection, "Begin"); (int)Call(it, "Compare", end) == 0; Call(it, "Next"))
                yield return it;
        }

        /// <summary>
        /// Keys join class and name, as "CustProperties/PW_Number". ToDictionary throws if two
        /// attributes give the same key.
        /// </summary>
        static Dictionary<string, object> Values(object doc)
        {
            return Items(Call(doc, "GetAttributeValueCollection"))
                .ToDictionary(it => Call(it, "GetClassName") + "/" + Call(it, "GetName"), it => Call(it, "GetValue"));
        }

        /// <summary>
        /// First throws when no attribute has that class and name. The writability check comes
        /// first, so a read-only attribute fails the assertion instead of reaching SetValue.
        /// </summary>
        static void SetValue(object doc, string className, string name, object value)
        {
            var it = Items(Call(doc, "GetAttributeValueCollection"))
                .First(i => (string)Call(i, "GetClassName") == className && (string)Call(i, "GetName") == name);
            Assert.Equal(1, Call(it, "GetIsWritable"));
            Call(it, "SetValue", value);
        }

        [Theory]
        [InlineData(Docx)]
        [InlineData(Xlsx)]
        [InlineData(Pptx)]
        public void AddedAttributesAndBuiltInPropertiesAreWrittenToTheFile(string mime)
        {
            var path = NewFile(mime);
            object doc = new AttrExchOfficeDocument();
            // Mode 1 opens the file for writing; the reopen below with 0 only reads.
            Call(doc, "Open", path, mime, 1);
            Assert.Equal(1, Call(doc, "AddAttribute", "CustProperties", "PW_Number", Type("Int")));
            Assert.Equal(1, Call(doc, "AddAttribute", "CustProperties", "PW_Title", Type("String")));
            Assert.Equal(1, Call(doc, "AddAttribute", "CustProperties", "PW_Scale", Type("Double")));
            Assert.Equal(1, Call(doc, "AddAttribute", "CustProperties", "PW_Issued", Type("Date")));
            // Custom attributes can be added (result 1), but a new name under BuiltinProperties is
            // refused with 0.
            Assert.Equal(0, Call(doc, "AddAttribute", "BuiltinProperties", "Other", Type("String")));
            SetValue(doc, "CustProperties", "PW_Number", 42);
            SetValue(doc, "CustProperties", "PW_Title", "Pump house");
            SetValue(doc, "CustProperties", "PW_Scale", 0.5);
            // The DateTime has no kind set. The read-back below expects the same clock time,
            // 10:30, so no time-zone shift is applied on the way.
            SetValue(doc, "CustProperties", "PW_Issued", new DateTime(2024, 3, 4, 10, 30, 0));
            // Company is a built-in property, so it is set without AddAttribute.
            SetValue(doc, "BuiltinProperties", "Company", "Acme");
            Call(doc, "Close");

            Call(doc, "Open", path, mime, 0);
            var read = Values(doc);
            // Assert.Equal compares through object here, so the value must come back as a boxed
            // Int32; a long 42 would not match. Likewise 0.5 must come back as a double.
            Assert.Equal(42, read["CustProperties/PW_Number"]);
            Assert.Equal("Pump house", read["CustProperties/PW_Title"]);
            Assert.Equal(0.5, read["CustProperties/PW_Scale"]);
            // a date is handed back as the file holds it, in universal time
            Assert.Equal("2024-03-04T10:30:00Z", read["CustProperties/PW_Issued"]);
            Assert.Equal("Acme", read["BuiltinProperties/Company"]);

            // Definitions are keyed by name alone, so this dictionary would throw if two classes
            // defined the same name.
            var types = Items(Call(doc, "GetAttributeDefinitionCollection"))
                .ToDictionary(it => (string)Call(it, "GetName"), it => Call(it, "GetType"));
            Assert.Equal(Type("Int"), types["PW_Number"]);
            // Created was never added, yet it has a definition typed Date.
            Assert.Equal(Type("Date"), types["Created"]);
            Call(doc, "Close");
            File.Delete(path);
        }

        [Theory]
        [InlineData(Docx)]
        [InlineData(Xlsx)]
        [InlineData(Pptx)]
        public void ADecimalNumberWrittenUnderACommaCultureReadsTheSameEverywhere(string mime)
        {
            var path = NewFile(mime);
            var culture = CultureInfo.CurrentCulture;
            object doc = new AttrExchOfficeDocument();
            try
            {
                // Under de-DE the decimal separator is a comma. The culture is set before Open so
                // that every step of writing runs under it.
                CultureInfo.CurrentCulture = new CultureInfo("de-DE");
                Call(doc, "Open", path, mime, 1);
                Call(doc, "AddAttribute", "CustProperties", "PW_Scale", Type("Double"));
                SetValue(doc, "CustProperties", "PW_Scale", 0.5);
                Call(doc, "Close");
                Call(doc, "Open", path, mime, 0);
                Assert.Equal(0.5, Values(doc)["CustProperties/PW_Scale"]);
                Call(doc, "Close");
                // Reading again under the invariant culture shows that the stored number does not
                // depend on the writer's culture.
                CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
                Call(doc, "Open", path, mime, 0);
                Assert.Equal(0.5, Values(doc)["CustProperties/PW_Scale"]);
                Call(doc, "Close");
            }
            finally { CultureInfo.CurrentCulture = culture; }
            File.Delete(path);
        }

        [Theory]
        [InlineData(Docx)]
        [InlineData(Xlsx)]
        [InlineData(Pptx)]
        public void ADocumentWithoutExtendedPropertiesIsReadAndWritten(string mime)
        {
            var path = NewFile(mime);
            // The cast gives the conditional a common type. Single throws unless the file has
            // exactly one extended-properties part, which NewFile guarantees.
            using (var package = mime == Docx ? (OpenXmlPackage)WordprocessingDocument.Open(path, true)
                : mime == Xlsx ? SpreadsheetDocument.Open(path, true) : PresentationDocument.Open(path, true))
                package.DeletePart(package.GetPartsOfType<ExtendedFilePropertiesPart>().Single());
            object doc = new AttrExchOfficeDocument();
            Call(doc, "Open", path, mime, 0);
            // Without the part, a read-only open offers no Company attribute.
            Assert.False(Values(doc).ContainsKey("BuiltinProperties/Company"));
            Call(doc, "Close");
            Call(doc, "Open", path, mime, 1);
            // Opened for writing, Company is offered and writable even though the part is gone.
            // The read-back below shows the value reaches the file anyway.
            SetValue(doc, "BuiltinProperties", "Company", "Acme");
            Call(doc, "Close");
            Call(doc, "Open", path, mime, 0);
            Assert.Equal("Acme", Values(doc)["BuiltinProperties/Company"]);
            Call(doc, "Close");
            File.Delete(path);
        }

        [Fact]
        public void WrongValuesAndAccessAreRefused()
        {
            var path = NewFile(Docx);
            object doc = new AttrExchOfficeDocument();
            // An unsupported mime is refused with ArgumentException. The same object is then
            // opened again on the next line.
            Assert.Throws<ArgumentException>(() => Call(doc, "Open", path, "application/pdf", 0));
            Call(doc, "Open", path, Docx, 1);
            Call(doc, "AddAttribute", "CustProperties", "PW_Number", Type("Int"));
            // A string for an Int attribute is refused with ArgumentException, which SetValue's
            // call passes through unwrapped.
            Assert.Throws<ArgumentException>(() => SetValue(doc, "CustProperties", "PW_Number", "forty"));
            Call(doc, "Close");
            Call(doc, "Open", path, Docx, 0);
            // In mode 0, AddAttribute throws InvalidOperationException instead of returning 0.
            Assert.Throws<InvalidOperationException>(() => Call(doc, "AddAttribute", "CustProperties", "X", Type("String")));
            Call(doc, "Close");
            File.Delete(path);
        }
    }
}
