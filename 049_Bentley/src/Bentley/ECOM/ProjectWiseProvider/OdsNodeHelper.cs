/*
 * Recognizes keys of ODS tree nodes. A key qualifies only when its type system is "pwgui" and its
 * class is "ODSComponent" or "ODSFolder", compared exactly and case-sensitively.
 */
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Identity;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.EC.Plugin;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    public class OdsNodeHelper
        {
        public static bool IsValidKey(ECTypedKey key)
            {
            return key.TypeSystem == "pwgui" && 
                    (key.ClassName == "ODSComponent" || key.ClassName == "ODSFolder");
            }
        }
    }
