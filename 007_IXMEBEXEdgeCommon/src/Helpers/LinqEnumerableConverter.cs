/*
 * A Newtonsoft.Json converter that writes lazy generic sequences, such as LINQ query results, as
 * JSON arrays by copying them into a List first; reading is not supported.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class LinqEnumerableConverter : JsonConverter
    {
        /// <summary>
        /// Leaves arrays, lists, collections and strings to the serializer's normal handling.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            return objectType.IsGenericType
                && !objectType.IsArray
                && typeof(IEnumerable).IsAssignableFrom(objectType)
                && !typeof(IList).IsAssignableFrom(objectType)
                && !typeof(ICollection).IsAssignableFrom(objectType)
                && !typeof(string).IsAssignableFrom(objectType);
        
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) 
        {
            // The element type is taken to be the last generic argument, so a grouping with <TKey,
            // TElement> becomes a List<TElement>, and the deferred query runs once here.
            Type type = value.GetType();

            // Create the List corresponding to the enumerable value and serialize it.
            IList array = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(type.GenericTypeArguments.Last()), value);
            
            // Because the List is an IList, serializing it does not select this converter again.
            serializer.Serialize(writer, array);
        }

        public override bool CanRead => false;

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }
    }
}
