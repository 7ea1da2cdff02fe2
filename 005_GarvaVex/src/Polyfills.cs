// Polyfill for net48: string.Contains with a comparison, which newer .NET has and the part calls.
using System;

namespace GarvaVex
{
    internal static class StringPolyfills
    {
        public static bool Contains(this string text, string value, StringComparison comparisonType) => text.IndexOf(value, comparisonType) >= 0;
    }
}
