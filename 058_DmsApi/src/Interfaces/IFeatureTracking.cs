namespace DmsApi.Interfaces
{
    // IFeatureTracking lets you record feature-usage.
    public interface IFeatureTracking
    {
        // SetApplication sets the name of the application to be used when recording feature usage.
        void SetApplication(string aplicationName);

        // RecordFeatureUsage logs the usages of a single feature.
        void RecordFeatureUsage(string featureName);

        // RecordFeatureUsageWithDocument logs the usages of a single feature with document info.
        void RecordFeatureUsageWithDocument(string featureName, string documentOdmaid);

        // RecordFeatureUsageWithDocument logs features usages with full information
        void RecordFeatureUsageWithDocument(string appName, string featureName, string documentOdmaid);
    }
}
