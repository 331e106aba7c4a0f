using Microsoft.Win32;
using WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    partial class AutoCADAddinExtension  : IBeBootstrapperApplication
    {
        public class Entry
        {
            public string ProductId { get; set; }
            public string Name { get; set; }
            public int Year { get; set; }

            public int Lang { get; set; }

            public string LangID { get; set; }

            public string LangName{get; set; }


        }
    }

}
