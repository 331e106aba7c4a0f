// Stand-in for Bentley.ConnectCoreLibs.Common.Guard of the maker's Bentley.ConnectCoreLibs.Common library (not served):
// argument checks that throw the framework's argument exceptions.
using System;

namespace Bentley.ConnectCoreLibs.Common
{
    public static class Guard
    {
        public static void ArgumentNotNullOrEmptyString(string argumentValue, string argumentName)
        {
            if (string.IsNullOrEmpty(argumentValue))
                throw new ArgumentException($"{argumentName} must not be null or empty.", argumentName);
        }

        public static void ArgumentNotNegativeValue(int argumentValue, string argumentName)
        {
            if (argumentValue < 0)
                throw new ArgumentOutOfRangeException(argumentName, argumentValue, $"{argumentName} must not be negative.");
        }
    }
}
