/*
 * Adds every element of a sequence to any collection in enumeration order, one Add call at a time,
 * after rejecting a null target or source with ArgumentNullException.
 */
using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Engine.Helpers
{

    public static class DictionaryExtensions
    {
        public static void AddRange<T>(this ICollection<T> target, IEnumerable<T> source)
        {
            if( target == null )
                throw new ArgumentNullException(nameof(target));
            if( source == null )
                throw new ArgumentNullException(nameof(source));

            foreach( var element in source ) {
                target.Add(element);
            }
        }
    }
}
