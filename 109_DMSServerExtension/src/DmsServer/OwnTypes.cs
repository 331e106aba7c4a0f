// Own types of the DMS server extension whose declarations were missing.
namespace DMSServerExtension
{
    /// <summary>A class named by a property's DELEGATE_PROPERTYPROVIDER custom attribute, which provides that property's values.</summary>
    public interface IPropertyProvider
    {
    }
}

namespace DmsUtility
{
    /// <summary>The columns of an environment whose values trigger the update of other columns.</summary>
    public class EnvironmentTriggeredColumns : System.Collections.Generic.HashSet<string>
    {
    }
}
