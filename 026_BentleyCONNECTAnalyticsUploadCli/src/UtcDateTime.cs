namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;

    /// <summary>
    /// A point in time that is always in UTC.
    /// </summary>
    public struct UtcDateTime
    {
        /// <summary>
        /// Constructor; the time must be of kind UTC.
        /// </summary>
        public UtcDateTime(DateTime value)
            : this()
        {
            if (value.Kind != DateTimeKind.Utc)
            {
                throw new ArgumentException("value must be a UTC time", "value");
            }

            Value = value;
        }

        /// <summary>
        /// The time.
        /// </summary>
        public DateTime Value { get; private set; }

        /// <summary>
        /// The current time.
        /// </summary>
        public static UtcDateTime Now
        {
            get { return new UtcDateTime(DateTime.UtcNow); }
        }
    }
}
