/*
 * Converts between DateTime and signed milliseconds since the Unix epoch in UTC, the form
 * ActivationKeyInfo stores in its serialized date fields.
 */
using System;

namespace Bentley.SelectServer.SES.ApiContracts.Protobuf
{
    /// <summary>
    /// Some utilities for converting types into types more usable by protocol buffers.
    /// </summary>
    public static class ProtobufUtilities
    {
        private static readonly DateTime _epochStart = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        public static DateTime ToDateTime(long sinceEpochMilliseconds)
        {
            return DateTime.SpecifyKind(_epochStart.Add(TimeSpan.FromMilliseconds(sinceEpochMilliseconds)), DateTimeKind.Utc);
        }

        public static long ConvertDateTime(DateTime datetime)
        {
            // Local or Unspecified values are first shifted to UTC, and the cast drops fractional
            // milliseconds, so 1970-01-01 00:00:01.0009Z becomes 1000 and converts back as
            // 00:00:01.000.
            return (long) datetime.ToUniversalTime().Subtract(_epochStart).TotalMilliseconds;
        }

        public static long ConvertDateTime(DateTimeOffset offset)
        {
            return ConvertDateTime(offset.UtcDateTime);
        }
    }
}
