/*
 * Stores dictionary entries as XML child elements, with each element's name holding the key and
 * its text holding the value. Reading parses each child through the TryParse helper and skips any
 * entry that fails, while writing uses ToString on keys and values. Equality compares contents
 * regardless of insertion order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Serialization;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    public class SerializableDictionary<T1, T2> : Dictionary<T1, T2>, IXmlSerializable, IEquatable<SerializableDictionary<T1, T2>>
    {

        public SerializableDictionary()
        {
        }

        /// <summary>
        /// Copies every entry of other, passing each value through onPair once, so the copy holds
        /// transformed values under the original keys.
        /// </summary>
        public SerializableDictionary(Dictionary<T1, T2> other, Func<T2, T2> onPair)
        {
            foreach (var pair in other)
            {
                this.Add(pair.Key, onPair(pair.Value));
            }
        }

        public XmlSchema GetSchema()
        {
            return (null);
        }

        public virtual void ReadXml(XmlReader reader)
        {
            var bDontCare = reader.MoveToElement();
            // ReadSubtree confines loading to the current element, so sibling content after it
            // stays unread by this call.
            var xRoot = XElement.Load(reader.ReadSubtree());
            foreach (var pair in xRoot.Elements())
            {
                T1 key;
                if (!pair.Name.LocalName.TryParse(out key))
                {
                    continue;
                }
                T2 value;
                if (!pair.Value.TryParse(out value))
                {
                    continue;
                }
                // Add throws on a duplicate key, so two children with the same name fail the whole
                // read.
                this.Add(key, value);
            }
        }
        public virtual void WriteXml(XmlWriter writer)
        {
            var xRoot = new XElement("");
            foreach (var pair in this)
            {
                xRoot.Add(new XElement(pair.Key.ToString(), pair.Value.ToString()));
            }
            xRoot.Save(writer);
        }

        public virtual bool Equals(SerializableDictionary<T1, T2> other)
        {
            if (ReferenceEquals(this, other))
            {
                return (true);
            }
            // A null other makes other?.Count null, which never equals an int, so null compares as
            // unequal.
            if (this.Count != other?.Count)
            {
                return (false);
            }
            // Sorting both sides by key makes order irrelevant; for example {a:1,b:2} and
            // {b:2,a:1} both become a,b and match.
            return (this.OrderBy(p => p.Key).SequenceEqual(other.OrderBy(p => p.Key)));
        }
    }
}
