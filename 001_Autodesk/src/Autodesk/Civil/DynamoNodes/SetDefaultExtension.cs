/*
 * Gives any IDictionary a get-or-add lookup. A present key returns its stored value; a missing key
 * gets a value from the factory, which is stored and returned.
 */
using System.Collections.Generic;
using Autodesk.DesignScript.Runtime;
using System;

namespace Autodesk.Civil.DynamoNodes
{
    [IsVisibleInDynamoLibrary(false)]
    public static class SetDefaultExtension
    {
        public static TValue SetDefault<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key, Func<TValue> initFunction)
        {
            TValue value;
            if (!dictionary.TryGetValue(key, out value))
            {
                // The factory runs only on a miss.
                return dictionary[key] = initFunction();
            }
            return value;
        }
    }
}
