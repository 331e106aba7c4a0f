namespace Bentley.ECOM.ProjectWiseProvider.Instances
{
    /// <summary>
    /// Names of the DMS schema and its classes that the spatial add-on reads.
    /// </summary>
    public static class PWBentleyDMSConstants
    {
        public const string BENTLEY_DMS_SCHEMA = "Bentley_DMS";           //!< the DMS schema
        public const int BENTLEY_DMS_SCHEMA_MAJOR_VERSION = 1;            //!< its major version
        public const string CLASS_DMSFOLDER = "DMSFolder";                //!< a DMS folder (project)
    }
}

// Namespaces that MapDefinition imports and from which it uses no type.
namespace Bentley.ECOM.ProjectWiseProvider.Extended.FileSystemResource { }
namespace Bentley.ECOM.ProjectWiseProvider.Extended.Query { }
namespace Bentley.ECOM.ProjectWiseProvider.Extended.Operations { }
namespace Bentley.ECOM.ProjectWiseProvider.Extended.Metadata { }
namespace Bentley.ECOM.ProjectWiseProvider.Extended.Services { }
