/*
 * Holds fixed string identifiers, each equal to its own property name. The first four cover
 * creating and loading projects in two variants, and the rest cover creating project entities.
 * Every property is a static getter that returns a verbatim literal.
 */
namespace PwdiProjectPresentation.FeatureTracking
{
    public class FeatureTrackingIds
    {
        public static string CreateProjectPW => @"CreateProjectPW";
        public static string LoadProjectPW => @"LoadProjectPW";
        public static string CreateProjectShare => @"CreateProjectShare";
        public static string LoadProjectShare => @"LoadProjectShare";

        public static string CreateLocation => @"CreateLocation";
        public static string CreateItem => @"CreateItem";
        public static string CreateMapping => @"CreateMapping";
        public static string CreateAsset => @"CreateAsset";
        public static string CreateComponent => @"CreateComponent";
        public static string CreatePerson => @"CreatePerson";
    }
}
