/*
 * Holds one static map from string keys to integer counts, shared program-wide.
 */
using System.Collections.Generic;

internal class CountRegistry
{
    /// <summary>
    /// Stays null until some code assigns a dictionary to it.
    /// </summary>
    internal static Dictionary<string, int> Counts;
}
