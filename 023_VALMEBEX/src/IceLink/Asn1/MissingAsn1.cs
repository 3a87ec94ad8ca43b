/*
 * Encodes and decodes ASN.1 values in the DER layout. Each value class reports its tag, class and
 * form through GetProperties and its content octets through GetContents, and Any.GetBytes frames
 * these with an identifier octet and a length. Parse goes the other way: it reads the identifier
 * and length, parses the children of constructed or indefinite values by calling itself, picks a
 * subclass from the universal tag, and keeps the exact bytes it consumed in SourceData. Parse
 * catches exceptions, so a truncated encoding gives null instead of an exception. The timestamp
 * helpers convert DateTime values to and from the digit strings that the time types carry.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Asn1
{
    /// <summary>
    /// The class bits of an ASN.1 identifier octet (X.690 section 8.1.2).
    /// </summary>
    internal enum UniversalClass
    {
        /// <summary>
        /// These values are the top two bits of the identifier octet: GetBytes shifts klass left by
        /// 6 and Parse shifts the identifier right by 6, so 2 gives 0x80.
        /// </summary>
        Universal = 0,
        Application = 1,
        ContextSpecific = 2,
        Private = 3
    }

    /// <summary>
    /// Any ASN.1 value, written and read in DER (X.690): identifier, length, contents.
    /// </summary>
    internal abstract class Any
    {
        /// <summary>
        /// The encoding this value was parsed from; null for a value built in code.
        /// </summary>
        public DataBuffer SourceData { get; set; }

        public abstract void GetProperties(out int tag, out int klass, out bool isConstructed, out bool isIndefinite);

        public abstract byte[] GetContents();

        public byte[] GetBytes()
        {
            int tag, klass;
            bool isConstructed, isIndefinite;
            GetProperties(out tag, out klass, out isConstructed, out isIndefinite);
            // A null from GetContents is written as zero-length contents.
            byte[] contents = GetContents() ?? new byte[0];

            var bytes = new ByteCollection();
            // Example: class 2, constructed, tag 1 gives 0x80 | 0x20 | 1 = 0xA1. tag is ORed in
            // directly, so it lands in the low five bits.
            bytes.Add((byte)((klass << 6) | (isConstructed ? 0x20 : 0) | tag));
            if (isIndefinite)
            {
                // The indefinite form writes the length octet 0x80, then the contents, then two
                // zero end-of-contents octets, with no byte count.
                bytes.Add(0x80);
                bytes.AddRange(contents);
                bytes.Add(0);
                bytes.Add(0);
                return bytes.ToArray();
            }
            // Short form: up to 127 bytes, the single octet is the length.
            if (contents.Length < 0x80)
            {
                bytes.Add((byte)contents.Length);
            }
            else
            {
                // Long form: the length in big-endian bytes without leading zeros, after 0x80 plus
                // their count. 300 bytes of contents give 0x82 0x01 0x2C.
                var length = new List<byte>();
                for (int value = contents.Length; value > 0; value >>= 8)
                {
                    length.Insert(0, (byte)value);
                }
                bytes.Add((byte)(0x80 | length.Count));
                bytes.AddRange(length.ToArray());
            }
            bytes.AddRange(contents);
            return bytes.ToArray();
        }

        public DataBuffer GetBuffer()
        {
            return DataBuffer.Wrap(GetBytes());
        }

        public static Any ParseBytes(byte[] bytes)
        {
            int offsetPlus;
            // Reads one value from the start of the array and ignores any bytes after it. A null
            // array throws here, before Parse, because bytes.Length is read first.
            return Parse(bytes, 0, bytes.Length, out offsetPlus);
        }

        public static Any ParseBuffer(DataBuffer buffer)
        {
            return ParseBytes(buffer.ToArray());
        }

        /// <summary>
        /// Reads one value at offset; returns null when the encoding is cut short or malformed.
        /// </summary>
        internal static Any Parse(byte[] bytes, int offset, int end, out int offsetPlus)
        {
            // offsetPlus is the number of bytes this value took, header included; it is 0 whenever
            // null is returned.
            offsetPlus = 0;
            // Any exception, such as an index past the array end in a truncated encoding, reaches
            // the catch and yields null.
            try
            {
                int start = offset;
                int identifier = bytes[offset++];
                int klass = identifier >> 6;
                bool isConstructed = (identifier & 0x20) != 0;
                int tag = identifier & 0x1F;
                // A low-bits value of 31 means a high tag number follows in base-128 octets, each
                // with bit 8 set except the last. 0x1F 0x81 0x00 gives tag 128.
                if (tag == 0x1F)
                {
                    tag = 0;
                    int b;
                    do
                    {
                        b = bytes[offset++];
                        tag = (tag << 7) | (b & 0x7F);
                    } while ((b & 0x80) != 0);
                }

                bool isIndefinite = false;
                // 0x80 marks indefinite length. Any other value with bit 8 set gives the count of
                // big-endian length octets, and a value below 0x80 is the length itself. 0x82 0x01
                // 0x2C reads as 300.
                int length = bytes[offset++];
                if (length == 0x80)
                {
                    isIndefinite = true;
                    length = -1;
                }
                else if ((length & 0x80) != 0)
                {
                    int count = length & 0x7F;
                    length = 0;
                    for (int i = 0; i < count; i++)
                    {
                        length = (length << 8) | bytes[offset++];
                    }
                }

                int contentsStart = offset;
                byte[] contents;
                List<Any> children = null;
                // The children of a definite value must end within its length. An indefinite value
                // runs until a 00 00 pair or the outer end.
                if (isIndefinite || isConstructed)
                {
                    children = new List<Any>();
                    int childOffset = offset;
                    int childEnd = isIndefinite ? end : offset + length;
                    while (childOffset < childEnd)
                    {
                        // The end-of-contents pair is consumed but not counted in contents.
                        if (isIndefinite && bytes[childOffset] == 0 && bytes[childOffset + 1] == 0)
                        {
                            childOffset += 2;
                            break;
                        }
                        int childLength;
                        // Each child is bounded by childEnd. A child that claims more bytes than
                        // its parent holds returns null, and so does the parent.
                        Any child = Parse(bytes, childOffset, childEnd, out childLength);
                        if (child == null)
                        {
                            return null;
                        }
                        children.Add(child);
                        childOffset += childLength;
                    }
                    contents = new byte[(isIndefinite ? childOffset - 2 : childOffset) - offset];
                    offset = childOffset;
                }
                else
                {
                    contents = new byte[length];
                    offset += length;
                }
                // A primitive length that reaches past end is rejected here, before any copy.
                if (offset > end)
                {
                    return null;
                }
                Array.Copy(bytes, contentsStart, contents, 0, contents.Length);

                Any any;
                // Only SEQUENCE and SET need the constructed bit, since only they use children.
                // The other universal tags are chosen by tag alone and built from the raw
                // contents.
                if (klass == (int)UniversalClass.Universal && isConstructed && tag == UniversalTag.SequenceType)
                {
                    any = new Sequence(children.ToArray());
                }
                else if (klass == (int)UniversalClass.Universal && isConstructed && tag == UniversalTag.SetType)
                {
                    any = new SetOf<Any>(children.ToArray());
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.IntegerType)
                {
                    any = new Integer(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.BitStringType)
                {
                    any = BitString.ParseContents(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.OctetStringType)
                {
                    any = new OctetString(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.NullType)
                {
                    any = new Null();
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.ObjectIdentifierType)
                {
                    any = ObjectIdentifier.ParseContents(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.PrintableStringType)
                {
                    any = new PrintableString(Utf8.Decode(contents, 0, contents.Length));
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.GeneralizedTimeType)
                {
                    // DeserializeTimestamp throws on a malformed string; the catch below then
                    // makes the whole parse return null.
                    any = new GeneralizedTime(Any.DeserializeTimestamp(Utf8.Decode(contents, 0, contents.Length)));
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.UtcTimeType)
                {
                    any = UtcTime.ParseContents(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.Utf8StringType)
                {
                    any = Utf8String.ParseContents(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.VisibleStringType)
                {
                    any = VisibleString.ParseContents(contents);
                }
                else if (klass == (int)UniversalClass.Universal && tag == UniversalTag.UniversalStringType)
                {
                    any = UniversalString.ParseContents(contents);
                }
                else
                {
                    any = Unknown.ParseContents(tag, klass, isConstructed, isIndefinite, contents);
                }

                // SourceData gets a copy of exactly the bytes read, from the identifier to the
                // last content or end-of-contents octet.
                offsetPlus = offset - start;
                var source = new byte[offsetPlus];
                Array.Copy(bytes, start, source, 0, offsetPlus);
                any.SourceData = DataBuffer.Wrap(source);
                return any;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }

        /// <summary>
        /// Writes the date as digits: each argument is the digit count of year, month, day, hour,
        /// minute and second; a two-digit year keeps the last two digits.
        /// </summary>
        public static string SerializeTimestamp(DateTime value, int yearDigits, int monthDigits, int dayDigits, int hourDigits, int minuteDigits, int secondDigits)
        {
            // Only a two-digit year is reduced modulo 100. PadLeft adds zeros but never cuts, so
            // Year % 100 of 7 gives 07 and month 3 gives 03.
            int year = yearDigits == 2 ? value.Year % 100 : value.Year;
            return year.ToString().PadLeft(yearDigits, '0') + value.Month.ToString().PadLeft(monthDigits, '0') + value.Day.ToString().PadLeft(dayDigits, '0')
                + value.Hour.ToString().PadLeft(hourDigits, '0') + value.Minute.ToString().PadLeft(minuteDigits, '0') + value.Second.ToString().PadLeft(secondDigits, '0');
        }

        /// <summary>
        /// Reads YYMMDDhhmmssZ or YYYYMMDDhhmmssZ as UTC; a two-digit year below 50 is 20YY (RFC 5280).
        /// </summary>
        public static DateTime DeserializeTimestamp(string value)
        {
            // Once the Z is gone, the length tells the form: 14 or more characters means a
            // four-digit year.
            value = value.TrimEnd('Z');
            int yearDigits = value.Length >= 14 ? 4 : 2;
            int year = int.Parse(value.Substring(0, yearDigits));
            if (yearDigits == 2)
            {
                year += year < 50 ? 2000 : 1900;
            }
            int month = int.Parse(value.Substring(yearDigits, 2));
            int day = int.Parse(value.Substring(yearDigits + 2, 2));
            int hour = int.Parse(value.Substring(yearDigits + 4, 2));
            int minute = int.Parse(value.Substring(yearDigits + 6, 2));
            // Seconds are optional; a string that ends after the minutes gives second 0. int.Parse
            // and the DateTime constructor throw on non-digits or out-of-range fields.
            int second = value.Length >= yearDigits + 10 ? int.Parse(value.Substring(yearDigits + 8, 2)) : 0;
            return new DateTime(year, month, day, hour, minute, second, DateTimeKind.Utc);
        }
    }

    /// <summary>
    /// A constructed value holding a list of values of one type.
    /// </summary>
    internal abstract class ArrayOf<T> : Any where T : Any
    {
        public T[] Values { get; set; }

        protected ArrayOf()
        {
            // A Sequence built with no arguments therefore encodes as an empty list rather than
            // failing on null.
            Values = new T[0];
        }
    }

    /// <summary>
    /// SEQUENCE: its values in order.
    /// </summary>
    internal class Sequence : ArrayOf<Any>
    {
        public Sequence()
        {
        }

        public Sequence(Any[] values)
        {
            // The given array is kept by reference, not copied.
            Values = values;
        }

        public override void GetProperties(out int tag, out int klass, out bool isConstructed, out bool isIndefinite)
        {
            tag = UniversalTag.SequenceType;
            klass = (int)UniversalClass.Universal;
            isConstructed = true;
            isIndefinite = false;
        }

        /// <summary>
        /// Each value is written with its own GetBytes, so nested values carry their own identifier
        /// and length.
        /// </summary>
        public override byte[] GetContents()
        {
            var bytes = new ByteCollection();
            foreach (Any value in Values)
            {
                bytes.AddRange(value.GetBytes());
            }
            return bytes.ToArray();
        }
    }

    /// <summary>
    /// A universal primitive value; the subclasses give its tag and contents.
    /// </summary>
    internal abstract class Primitive : Any
    {
        protected abstract int Tag { get; }

        /// <summary>
        /// Every subclass is universal, primitive and of definite length; only the tag differs.
        /// </summary>
        public override void GetProperties(out int tag, out int klass, out bool isConstructed, out bool isIndefinite)
        {
            tag = Tag;
            klass = (int)UniversalClass.Universal;
            isConstructed = false;
            isIndefinite = false;
        }
    }

    /// <summary>
    /// INTEGER, kept as its unsigned big-endian magnitude. A leading zero is added on writing
    /// when the high bit is set, so the value stays positive.
    /// </summary>
    internal class Integer : Primitive
    {
        public byte[] Value { get; set; }

        public Integer(byte[] value)
        {
            Value = value;
        }

        public Integer(int value)
        {
            // Takes the low byte and shifts right until nothing is left. 300 gives 0x01 0x2C, and
            // 0 still gives one 0x00 byte because the body runs once.
            var bytes = new List<byte>();
            do
            {
                bytes.Insert(0, (byte)value);
                value >>= 8;
            } while (value > 0);
            Value = bytes.ToArray();
        }

        /// <summary>
        /// The value as an int; only for small values such as a version.
        /// </summary>
        public int ToInt32()
        {
            // Folds the bytes most significant first: 0x01 0x2C gives 300. A leading 0x00 from
            // parsed contents adds nothing, and bytes before the last four are shifted out of the
            // int.
            int value = 0;
            foreach (byte b in Value)
            {
                value = (value << 8) | b;
            }
            return value;
        }

        protected override int Tag { get { return UniversalTag.IntegerType; } }

        public override byte[] GetContents()
        {
            // A null or empty Value writes a single 0x00, the INTEGER zero.
            if (Value == null || Value.Length == 0)
            {
                return new byte[] { 0 };
            }
            // 0x80 alone would read as negative, so it becomes 0x00 0x80. The new array starts
            // zeroed, which supplies that first byte.
            if (Value[0] >= 0x80)
            {
                var contents = new byte[Value.Length + 1];
                BitAssistant.Copy(Value, 0, contents, 1, Value.Length);
                return contents;
            }
            // Otherwise the stored array itself is returned.
            return Value;
        }
    }

    /// <summary>
    /// BIT STRING with no unused bits.
    /// </summary>
    internal class BitString : Primitive
    {
        public byte[] Value { get; set; }

        public BitString(byte[] value)
        {
            Value = value;
        }

        protected override int Tag { get { return UniversalTag.BitStringType; } }

        public override byte[] GetContents()
        {
            // The extra first byte stays 0; it is the count of unused bits.
            var contents = new byte[Value.Length + 1];
            BitAssistant.Copy(Value, 0, contents, 1, Value.Length);
            return contents;
        }

        public static BitString ParseContents(byte[] contents)
        {
            // Drops that first byte without reading its value.
            return new BitString(BitAssistant.SubArray(contents, 1, contents.Length - 1));
        }
    }

    internal class OctetString : Primitive
    {
        public byte[] Value { get; set; }

        public OctetString(byte[] value)
        {
            Value = value;
        }

        protected override int Tag { get { return UniversalTag.OctetStringType; } }

        public override byte[] GetContents()
        {
            // The contents are the stored array itself.
            return Value;
        }
    }

    internal class Null : Primitive
    {
        protected override int Tag { get { return UniversalTag.NullType; } }

        public override byte[] GetContents()
        {
            // The contents are always empty, so NULL encodes as its identifier and a 0x00 length.
            return new byte[0];
        }
    }

    /// <summary>
    /// OBJECT IDENTIFIER, kept in dotted form ("1.2.840.113549.1.1.11").
    /// </summary>
    internal class ObjectIdentifier : Primitive
    {
        public string Value { get; set; }

        public ObjectIdentifier(string value)
        {
            Value = value;
        }

        protected override int Tag { get { return UniversalTag.ObjectIdentifierType; } }

        public override byte[] GetContents()
        {
            string[] parts = Value.Split('.');
            var arcs = new List<long>();
            // The first two arcs share one number, 40 * first + second, so 1.2 becomes 42.
            arcs.Add(long.Parse(parts[0]) * 40 + long.Parse(parts[1]));
            for (int i = 2; i < parts.Length; i++)
            {
                arcs.Add(long.Parse(parts[i]));
            }
            var contents = new List<byte>();
            foreach (long arc in arcs)
            {
                var encoded = new List<byte>();
                long value = arc;
                // Each arc is written in base 128, most significant group first, with bit 8 set on
                // every byte but the last. 840 gives 0x86 0x48, and 113549 gives 0x86 0xF7 0x0D.
                encoded.Insert(0, (byte)(value & 0x7F));
                for (value >>= 7; value > 0; value >>= 7)
                {
                    encoded.Insert(0, (byte)(0x80 | (value & 0x7F)));
                }
                contents.AddRange(encoded);
            }
            return contents.ToArray();
        }

        public static ObjectIdentifier ParseContents(byte[] contents)
        {
            var arcs = new List<string>();
            long value = 0;
            foreach (byte b in contents)
            {
                // A byte with bit 8 set continues the current arc; the first byte without it
                // completes the arc.
                value = (value << 7) | (long)(b & 0x7F);
                if ((b & 0x80) == 0)
                {
                    if (arcs.Count == 0)
                    {
                        // The first arc is capped at 2, since only arc 2 allows a second arc above
                        // 39. 42 gives 1.2 and 120 gives 2.40.
                        long first = Math.Min(value / 40, 2);
                        arcs.Add(first.ToString());
                        arcs.Add((value - first * 40).ToString());
                    }
                    else
                    {
                        arcs.Add(value.ToString());
                    }
                    value = 0;
                }
            }
            // Empty contents give an empty string. A last byte that still has bit 8 set is
            // dropped, together with its unfinished arc.
            return new ObjectIdentifier(string.Join(".", arcs.ToArray()));
        }
    }

    internal class PrintableString : Primitive
    {
        public string Value { get; set; }

        public PrintableString(string value)
        {
            Value = value;
        }

        protected override int Tag { get { return UniversalTag.PrintableStringType; } }

        public override byte[] GetContents()
        {
            // The contents are the UTF-8 bytes of Value; Parse reads them back with Utf8.Decode.
            return Utf8.Encode(Value);
        }
    }

    /// <summary>
    /// GeneralizedTime to the second: YYYYMMDDhhmmssZ.
    /// </summary>
    internal class GeneralizedTime : Primitive
    {
        public DateTime Value { get; set; }

        public GeneralizedTime(DateTime value)
        {
            Value = value;
        }

        protected override int Tag { get { return UniversalTag.GeneralizedTimeType; } }

        public override byte[] GetContents()
        {
            // The fields are written as stored in Value, with no conversion to UTC, and then Z is
            // appended; Parse reads them back through DeserializeTimestamp.
            return Utf8.Encode(Any.SerializeTimestamp(Value, 4, 2, 2, 2, 2, 2) + "Z");
        }
    }
}
