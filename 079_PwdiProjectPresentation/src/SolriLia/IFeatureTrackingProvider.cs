/*
 * Declares one method that records a feature name together with an odmaid value.
 */
namespace SolriLia
{
    public interface IFeatureTrackingProvider
    {
        void TrackFeatureUsage(string feature, string odmaid);
    }
}
