/*
 * Each test opens a design file on one shared application object, loads the add-in, and then asks
 * the linker's provider for parameters, references or highlighting. The shared object holds the
 * active design file and model, and the provider reads them. OpenDesignFile must therefore run
 * before any provider call. It also points Utilities.ComApp at that same object before every load.
 */
using System;
using System.Linq;
using Bentley.Interop.MicroStationDGN;
using Bentley.MicroStation.InteropServices;
using UstnApplicationLinker;
using Xunit;

namespace DMAddin4Ustn.Tests
{
    /// <summary>
    /// MicroStation (its stand-in) starts the dependency add-in, which then answers the MicroStation linker's questions
    /// about the open design file and its selection.
    /// </summary>
    public class UstnProviderTests
    {
        // the add-in keeps the first application object it is given, as inside MicroStation
        private static readonly Application s_app = new Application();

        /// <summary>
        /// Makes the named design file active with a single model named "Default", loads the add-in
        /// with a zero handle and no arguments, and returns the active model so the test can add
        /// and select elements in it.
        /// </summary>
        private static ModelReference OpenDesignFile(string fullName)
        {
            Utilities.ComApp = s_app;
            s_app.ActiveDesignFile = new DesignFile(fullName);
            s_app.ActiveModelReference = s_app.ActiveDesignFile.Models.Add("Default");
            // The add-in is loaded only after the file and model are active, so the provider sees
            // them on its first call.
            new ObbeRix.DMAddin4Ustn(IntPtr.Zero).Load(new string[0]);
            return s_app.ActiveModelReference;
        }

        [Fact]
        public void TheSelectedTextGoesToTheLinkerWithItsFileAndReference()
        {
            // The "<Default>" suffix of the name is expected to be dropped from the document's
            // file path.
            ModelReference model = OpenDesignFile("/plant/pumps.dgn<Default>");
            model.AddElement(new TextElement(7, "not selected"));
            // Only the node with id 42 is selected; the text element with id 7 shows that
            // unselected elements are left out.
            model.SelectElement(model.AddElement(new TextNodeElement(42, "PUMP P-101", "50 m3/h")), true);

            AppParameters selected = UstnLinker.Provider.GetParameters();

            Assert.Equal("/plant/pumps.dgn", selected.Document.FilePath);
            // The node's two lines are joined, each followed by a newline.
            Assert.Equal("PUMP P-101\n50 m3/h\n", selected.RefData.DisplayText);
            // The reference is built from the model name and the element id, with no third part.
            Assert.Equal(UstnLinker.CreateReferenceFromParts("Default", "42", null), selected.Reference);
        }

        [Fact]
        public void TheLinkerOfAnotherProgramReachesMicroStationThroughTheAddInsPort()
        {
            ModelReference model = OpenDesignFile("/plant/pumps.dgn<Default>");
            model.SelectElement(model.AddElement(new TextNodeElement(43, "PUMP P-102")), true);

            // PartnerApp reaches the add-in from outside and is expected to see the same file path
            // and reference as the in-process provider.
            var partner = new PartnerApp();
            Assert.Equal("/plant/pumps.dgn", partner.GetDocument().FilePath);
            Assert.Equal(UstnLinker.CreateReferenceFromParts("Default", "43", null), partner.GetParameters().Reference);
        }

        [Fact]
        public void AnElementsPropertiesBecomeParametersAndItsLinkIsHighlighted()
        {
            // This name has no model suffix, and the helper still names the model "Default", so
            // the reference below uses that name.
            ModelReference model = OpenDesignFile("/plant/valves.dgn");
            Element valve = model.AddElement(new Element(5));
            valve.Properties["Description"] = "Gate valve";
            valve.Properties["Size"] = "DN100";
            valve.Properties["Ports[0]"] = "in";
            valve.Properties["Ports[1]"] = "out";
            string reference = UstnLinker.CreateReferenceFromParts("Default", "5", null);

            Parameters parameters = UstnLinker.Provider.GetParametersByReference(reference);
            // The short text is the model name in parentheses followed by the Description
            // property.
            Assert.Equal("(Default)Gate valve", parameters.ShortText);
            // Names are sorted before comparing, so the order of Params is not fixed here; indexed
            // names such as "Ports[0]" are kept as they stand.
            Assert.Equal(new[] { "Description", "Ports[0]", "Ports[1]", "Size" }, parameters.Params.Select(p => p.Name).OrderBy(n => n));
            Assert.Equal("out", parameters.Params.Single(p => p.Name == "Ports[1]").Value);

            // The redraw count is taken before highlighting; exactly one redraw is expected.
            int redraws = s_app.RedrawCount;
            LinkObjectID link = new LinkObjectID();
            // The path differs from the open file's path in case, yet highlighting is still
            // expected to select the element.
            link.FilePath = "/PLANT/VALVES.DGN";
            link.Reference = reference;
            UstnLinker.Provider.HighlightObjects(new[] { link });
            ElementEnumerator selection = model.GetSelectedElements();
            Assert.True(selection.MoveNext());
            Assert.Same(valve, selection.Current);
            Assert.Equal(redraws + 1, s_app.RedrawCount);
        }
    }
}
