using Microsoft.Office.Core;

namespace PWOfficeAddInImpl.Tests
{
    // The add-in's entry in Office's list of COM add-ins, as Office hands it to OnConnection. Word itself is the
    // stand-in of stubs/Microsoft.Office.Interop.Word (ApplicationClass).
    class AddIn : COMAddIn
    {
        public string ProgId { get { return "PWOfficeAddIn.ConnectProxy_15"; } }
        public object Object { get; set; }
        public bool Connect { get; set; }
    }
}
