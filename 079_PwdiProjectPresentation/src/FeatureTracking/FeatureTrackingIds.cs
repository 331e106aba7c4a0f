namespace PwdiProjectPresentation.FeatureTracking
{
    internal class FeatureTrackingIds
    {
        public static string CreateProjectPW => @"CreateProjectPW";
        public static string LoadProjectPW => @"LoadProjectPW";
        public static string CreateProjectShare => @"CreateProjectShare";
        public static string LoadProjectShare => @"LoadProjectShare";

        public static string CreateLocation => @"CreateLocation";
        public static string CreateItem => @"CreateItem";
        public static string CreateMapping => @"CreateMapping";
    }
}
