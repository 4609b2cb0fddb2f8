/*
 * A marker attribute with no members, allowed once per property and inherited by overriding
 * properties.
 */
using System;

namespace IXMEBEX.Edge.Common
{
    [AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = false)]
    public sealed class RedactInLogAttribute : Attribute
    {
        public RedactInLogAttribute()
        {
        }
    }
}
