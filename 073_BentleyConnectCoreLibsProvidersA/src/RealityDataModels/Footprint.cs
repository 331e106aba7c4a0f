namespace Bentley.ConnectCoreLibs.Providers.Abstractions.RealityDataModels
{
    /// <summary>
    /// A footprint of a region
    /// </summary>
    public class Footprint
    {
        /// <summary>
        /// Coordinates of the footprint
        /// </summary>
        public Points[]? Coordinates;
    }

    /// <summary>
    /// A set of points on the map
    /// </summary>
    public class Points
    {
        /// <summary>
        /// Latitude of a pin
        /// </summary>
        public double Latitude;
        /// <summary>
        /// Longitude of a pin
        /// </summary>
        public double Longitude;
    }
}
