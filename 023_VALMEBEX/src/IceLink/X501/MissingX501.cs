/*
 * Models X.501 distinguished names as plain objects that convert to and from the Asn1 types. A
 * Name holds relative distinguished names, each holding Attributes that pair an OID string with
 * the complete DER encoding of their value. The ToAsn1 methods build the nested SEQUENCE/SET
 * structure from the outside in. The FromAsn1 methods walk a parsed tree the same way and drop
 * members of the wrong shape instead of failing. A caller can look up
 * Name.GetAttribute(AttributeType.CommonName) and then read it with AttributeValueAsString.
 */
using System.Collections.Generic;
using VALMEBEX.IceLink.Asn1;

namespace VALMEBEX.IceLink.X501
{
    /// <summary>
    /// Attribute type object identifiers (X.520).
    /// </summary>
    internal class AttributeType
    {
        /// <summary>
        /// GetAttribute compares Type with plain string equality, so a lookup matches only this
        /// exact dotted form.
        /// </summary>
        public const string CommonName = "2.5.4.3";
    }

    /// <summary>
    /// A string written as a PrintableString.
    /// </summary>
    internal class DirectoryString
    {
        public string Value { get; set; }

        public DirectoryString(string value)
        {
            Value = value;
        }

        /// <summary>
        /// Always yields a PrintableString, never one of the other string types that
        /// Attribute.AttributeValueAsString can read back.
        /// </summary>
        public PrintableString ToAsn1Printable()
        {
            return new PrintableString(Value);
        }
    }

    /// <summary>
    /// AttributeTypeAndValue: an object identifier and the DER encoding of its value.
    /// </summary>
    internal class Attribute
    {
        public string Type { get; set; }

        /// <summary>
        /// Holds the whole encoding of the value, tag included, not just its contents: ToAsn1
        /// re-parses it with Any.ParseBytes, and FromAsn1 fills it from GetBytes.
        /// </summary>
        public byte[] Value { get; set; }

        public Attribute(string type, byte[] value)
        {
            Type = type;
            Value = value;
        }

        /// <summary>
        /// The value's text when it is one of the string types, else null.
        /// </summary>
        public string AttributeValueAsString()
        {
            // Value is parsed again on every call. A value of any other ASN.1 type gives null, the
            // same result as a missing string.
            Any value = Any.ParseBytes(Value);
            if (value is PrintableString) { return ((PrintableString)value).Value; }
            if (value is Utf8String) { return ((Utf8String)value).Value; }
            if (value is VisibleString) { return ((VisibleString)value).Value; }
            if (value is UniversalString) { return ((UniversalString)value).Value; }
            return null;
        }

        public Sequence ToAsn1()
        {
            // The stored bytes are parsed back into an Any so they can sit as the second element,
            // which keeps FromAsn1 and ToAsn1 symmetric.
            return new Sequence(new Any[] { new ObjectIdentifier(Type), Any.ParseBytes(Value) });
        }

        public static Attribute FromAsn1(Sequence sequence)
        {
            // Reads elements 0 and 1 without checking the length;
            // RelativeDistinguishedName.FromAsn1 checks for at least two first. A first element
            // that is not an OID gives null, which that caller drops.
            var type = sequence.Values[0] as ObjectIdentifier;
            return type == null ? null : new Attribute(type.Value, sequence.Values[1].GetBytes());
        }
    }

    /// <summary>
    /// RelativeDistinguishedName: a SET OF attributes.
    /// </summary>
    internal class RelativeDistinguishedName
    {
        public Attribute[] Attributes { get; set; }

        public RelativeDistinguishedName(Attribute[] attributes)
        {
            Attributes = attributes;
        }

        public SetOf<Sequence> ToAsn1()
        {
            var values = new List<Sequence>();
            foreach (Attribute attribute in Attributes)
            {
                values.Add(attribute.ToAsn1());
            }
            return new SetOf<Sequence>(values.ToArray());
        }

        /// <summary>
        /// Members that are not two-element sequences with an OID first are skipped silently. An
        /// empty set, or one with only malformed members, gives an empty Attributes array, not
        /// null.
        /// </summary>
        public static RelativeDistinguishedName FromAsn1(SetOf<Any> set)
        {
            var attributes = new List<Attribute>();
            foreach (Any value in set.Values)
            {
                var sequence = value as Sequence;
                if (sequence != null && sequence.Values.Length >= 2)
                {
                    Attribute attribute = Attribute.FromAsn1(sequence);
                    if (attribute != null)
                    {
                        attributes.Add(attribute);
                    }
                }
            }
            return new RelativeDistinguishedName(attributes.ToArray());
        }
    }

    /// <summary>
    /// Name: a SEQUENCE OF relative distinguished names.
    /// </summary>
    internal class Name
    {
        public RelativeDistinguishedName[] RelativeDistinguishedNames { get; set; }

        public Name(RelativeDistinguishedName[] relativeDistinguishedNames)
        {
            RelativeDistinguishedNames = relativeDistinguishedNames;
        }

        /// <summary>
        /// The first attribute of the given type, or null.
        /// </summary>
        public Attribute GetAttribute(string type)
        {
            // Walks the RDNs in order and the attributes inside each one, returning the first
            // match; for a name with two CN RDNs, the one encoded first wins. A null
            // RelativeDistinguishedNames or Attributes array throws, because foreach does not
            // check for null.
            foreach (RelativeDistinguishedName name in RelativeDistinguishedNames)
            {
                foreach (Attribute attribute in name.Attributes)
                {
                    if (attribute.Type == type)
                    {
                        return attribute;
                    }
                }
            }
            return null;
        }

        public Sequence ToAsn1()
        {
            var values = new List<Any>();
            foreach (RelativeDistinguishedName name in RelativeDistinguishedNames)
            {
                values.Add(name.ToAsn1());
            }
            return new Sequence(values.ToArray());
        }

        public static Name FromAsn1(Any any)
        {
            // Input that is not a sequence gives null. Members that are not SET OF are skipped,
            // and the rest keep their encoded order.
            var sequence = any as Sequence;
            if (sequence == null)
            {
                return null;
            }
            var names = new List<RelativeDistinguishedName>();
            foreach (Any value in sequence.Values)
            {
                var set = value as SetOf<Any>;
                if (set != null)
                {
                    names.Add(RelativeDistinguishedName.FromAsn1(set));
                }
            }
            return new Name(names.ToArray());
        }
    }
}
