/*
 * Models an X.509 certificate as plain objects that convert to and from the Asn1 types. A
 * Certificate holds a TbsCertificate, which is built from an AlgorithmIdentifier, two Names, a
 * Validity of two Time values and a SubjectPublicKeyInfo. Each type's ToAsn1 calls the ToAsn1 of
 * its parts to build the encoding, and each FromAsn1 calls its parts' FromAsn1 to parse one. The
 * parsers return null when the outer shape is wrong. An inner part that fails to parse leaves a
 * null property inside an otherwise built object, and a later ToAsn1 then throws on it.
 */
using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Asn1;
using VALMEBEX.IceLink.X501;

namespace VALMEBEX.IceLink.X509
{
    /// <summary>
    /// AlgorithmIdentifier (RFC 5280 section 4.1.1.2): an object identifier and optional parameters.
    /// </summary>
    internal class AlgorithmIdentifier
    {
        /// <summary>
        /// Key algorithm OIDs, which GetRsa and GetEcPublicKey use as the algorithm of a
        /// SubjectPublicKeyInfo.
        /// </summary>
        internal const string RsaEncryptionOid = "1.2.840.113549.1.1.1";
        internal const string EcPublicKeyOid = "1.2.840.10045.2.1";

        public string Algorithm { get; set; }

        /// <summary>
        /// A null value leaves the parameters out of the encoding entirely, while a Null instance
        /// writes an explicit ASN.1 NULL. The RSA presets use Null; the ECDSA presets use null.
        /// </summary>
        public Any Parameters { get; set; }

        public AlgorithmIdentifier(string algorithm, Any parameters)
        {
            Algorithm = algorithm;
            Parameters = parameters;
        }

        /// <summary>
        /// Each preset getter builds a new instance, so a caller can change the one it gets without
        /// affecting later callers.
        /// </summary>
        public static AlgorithmIdentifier Sha1WithRsaEncryption
        {
            get { return new AlgorithmIdentifier("1.2.840.113549.1.1.5", new Null()); }
        }

        public static AlgorithmIdentifier Sha256WithRsaEncryption
        {
            get { return new AlgorithmIdentifier("1.2.840.113549.1.1.11", new Null()); }
        }

        public static AlgorithmIdentifier EcdsaWithSha256
        {
            get { return new AlgorithmIdentifier("1.2.840.10045.4.3.2", null); }
        }

        public static AlgorithmIdentifier EcdsaWithSha384
        {
            get { return new AlgorithmIdentifier("1.2.840.10045.4.3.3", null); }
        }

        public static AlgorithmIdentifier EcdsaWithSha512
        {
            get { return new AlgorithmIdentifier("1.2.840.10045.4.3.4", null); }
        }

        public static AlgorithmIdentifier GetRsa()
        {
            return new AlgorithmIdentifier(RsaEncryptionOid, new Null());
        }

        public static AlgorithmIdentifier GetEcPublicKey(string namedCurveOid)
        {
            // For EC keys, the parameters field carries the named curve's OID.
            return new AlgorithmIdentifier(EcPublicKeyOid, new ObjectIdentifier(namedCurveOid));
        }

        /// <summary>
        /// True when both name the same algorithm, whatever their parameters.
        /// </summary>
        public static bool AlgorithmsAreEqual(AlgorithmIdentifier algorithm1, AlgorithmIdentifier algorithm2)
        {
            // Two nulls count as equal; a null and a non-null do not.
            if (algorithm1 == null || algorithm2 == null)
            {
                return algorithm1 == algorithm2;
            }
            // Compares only the OID strings, ordinally. Two GetEcPublicKey results for different
            // curves are equal here but not in AreEqual.
            return algorithm1.Algorithm == algorithm2.Algorithm;
        }

        /// <summary>
        /// True when both name the same algorithm with the same encoded parameters.
        /// </summary>
        public static bool AreEqual(AlgorithmIdentifier algorithm1, AlgorithmIdentifier algorithm2)
        {
            if (!AlgorithmsAreEqual(algorithm1, algorithm2))
            {
                return false;
            }
            // Once AlgorithmsAreEqual has passed, a null algorithm1 means algorithm2 is null too.
            if (algorithm1 == null)
            {
                return true;
            }
            // Absent parameters and an explicit NULL both become null here. So
            // Sha256WithRsaEncryption equals an identifier with the same OID and no parameters.
            byte[] parameters1 = algorithm1.Parameters == null || algorithm1.Parameters is Null ? null : algorithm1.Parameters.GetBytes();
            byte[] parameters2 = algorithm2.Parameters == null || algorithm2.Parameters is Null ? null : algorithm2.Parameters.GetBytes();
            if (parameters1 == null || parameters2 == null)
            {
                // When either side is null, the two are equal only if both are.
                return parameters1 == parameters2;
            }
            return BitAssistant.SequencesAreEqual(parameters1, parameters2);
        }

        public Sequence ToAsn1()
        {
            return Parameters == null
                ? new Sequence(new Any[] { new ObjectIdentifier(Algorithm) })
                : new Sequence(new Any[] { new ObjectIdentifier(Algorithm), Parameters });
        }

        public static AlgorithmIdentifier FromAsn1(Any any)
        {
            var sequence = any as Sequence;
            // Input that is not a sequence, an empty sequence, or one whose first element is not
            // an OID gives null.
            if (sequence == null || sequence.Values.Length < 1 || !(sequence.Values[0] is ObjectIdentifier))
            {
                return null;
            }
            // Only the first two elements are read; any further elements are ignored.
            return new AlgorithmIdentifier(((ObjectIdentifier)sequence.Values[0]).Value, sequence.Values.Length > 1 ? sequence.Values[1] : null);
        }
    }

    /// <summary>
    /// SubjectPublicKeyInfo: the key's algorithm and the key itself as a BIT STRING.
    /// </summary>
    internal class SubjectPublicKeyInfo
    {
        public AlgorithmIdentifier Algorithm { get; set; }

        public byte[] SubjectPublicKey { get; set; }

        public Sequence ToAsn1()
        {
            // Algorithm must be set; calling ToAsn1 on a null Algorithm throws a
            // NullReferenceException.
            return new Sequence(new Any[] { Algorithm.ToAsn1(), new BitString(SubjectPublicKey) });
        }

        public static SubjectPublicKeyInfo FromAsn1(Any any)
        {
            var sequence = any as Sequence;
            // Checks only that the second element is a BIT STRING. Algorithm is null when the
            // first element is not a valid AlgorithmIdentifier.
            if (sequence == null || sequence.Values.Length < 2 || !(sequence.Values[1] is BitString))
            {
                return null;
            }
            return new SubjectPublicKeyInfo
            {
                Algorithm = AlgorithmIdentifier.FromAsn1(sequence.Values[0]),
                SubjectPublicKey = ((BitString)sequence.Values[1]).Value
            };
        }
    }

    /// <summary>
    /// The extensions of a certificate, kept as their encoded SEQUENCE.
    /// </summary>
    internal class Extensions
    {
        /// <summary>
        /// Holds the element found inside the [3] tag. TbsCertificate.ToAsn1 writes
        /// Value.GetBytes() inside a new explicit [3], so the extensions pass through without being
        /// interpreted.
        /// </summary>
        public Any Value { get; set; }

        public Extensions(Any value)
        {
            Value = value;
        }
    }

    /// <summary>
    /// Time: UTCTime or GeneralizedTime.
    /// </summary>
    internal class Time
    {
        public DateTime Value { get; set; }

        /// <summary>
        /// On output, this selects which encoding is written; on input, it records which one was
        /// read, so a round trip keeps the original form.
        /// </summary>
        public TimeType Type { get; set; }

        public Time(DateTime value, TimeType type)
        {
            Value = value;
            Type = type;
        }

        public Any ToAsn1()
        {
            // Any Type other than Utc is written as GeneralizedTime.
            return Type == TimeType.Utc ? (Any)new UtcTime(Value) : new GeneralizedTime(Value);
        }

        public static Time FromAsn1(Any any)
        {
            if (any is UtcTime)
            {
                return new Time(((UtcTime)any).Value, TimeType.Utc);
            }
            if (any is GeneralizedTime)
            {
                return new Time(((GeneralizedTime)any).Value, TimeType.Generalized);
            }
            return null;
        }
    }

    /// <summary>
    /// The validity period, encoded as a SEQUENCE of notBefore and notAfter.
    /// </summary>
    internal class Validity
    {
        public Time NotBefore { get; set; }

        public Time NotAfter { get; set; }

        public Sequence ToAsn1()
        {
            return new Sequence(new Any[] { NotBefore.ToAsn1(), NotAfter.ToAsn1() });
        }

        public static Validity FromAsn1(Any any)
        {
            var sequence = any as Sequence;
            if (sequence == null || sequence.Values.Length < 2)
            {
                return null;
            }
            var validity = new Validity { NotBefore = Time.FromAsn1(sequence.Values[0]), NotAfter = Time.FromAsn1(sequence.Values[1]) };
            // If either time fails to parse, the whole Validity is null rather than half filled.
            return validity.NotBefore == null || validity.NotAfter == null ? null : validity;
        }
    }

    /// <summary>
    /// TBSCertificate (RFC 5280 section 4.1): version [0] EXPLICIT, serial number, signature
    /// algorithm, issuer, validity, subject, public key, unique ids [1] and [2] IMPLICIT,
    /// extensions [3] EXPLICIT.
    /// </summary>
    internal class TbsCertificate
    {
        /// <summary>
        /// The encoded version number is one less than the version's name, so v3 is stored as 2.
        /// </summary>
        public const int Version3 = 2;

        public int Version { get; set; }
        public byte[] SerialNumber { get; set; }
        public AlgorithmIdentifier SignatureAlgorithm { get; set; }
        public Name Issuer { get; set; }
        public Validity Validity { get; set; }
        public Name Subject { get; set; }
        public SubjectPublicKeyInfo SubjectPublicKeyInfo { get; set; }
        public byte[] IssuerUniqueId { get; set; }
        public byte[] SubjectUniqueId { get; set; }
        public Extensions Extensions { get; set; }

        /// <summary>
        /// The value this was parsed from; null when built in code.
        /// </summary>
        public Any SourceAsn { get; set; }

        public Sequence ToAsn1()
        {
            int contextSpecific = (int)UniversalClass.ContextSpecific;
            var values = new List<Any>();
            // Version 0 (v1) is the default and is left out. Any other value goes inside [0] as
            // the INTEGER's full encoding, because this tag is explicit.
            if (Version != 0)
            {
                values.Add(new Unknown(0, contextSpecific, true, false, new Integer(Version).GetBytes()));
            }
            values.Add(new Integer(SerialNumber));
            // SignatureAlgorithm, Issuer, Validity, Subject and SubjectPublicKeyInfo must all be
            // set, since ToAsn1 is called on each of them. A TBS parsed from a certificate with
            // unreadable times has a null Validity, and re-encoding it throws.
            values.Add(SignatureAlgorithm.ToAsn1());
            values.Add(Issuer.ToAsn1());
            values.Add(Validity.ToAsn1());
            values.Add(Subject.ToAsn1());
            values.Add(SubjectPublicKeyInfo.ToAsn1());
            // The unique IDs are implicitly tagged: the tag replaces the BIT STRING's own, so only
            // GetContents goes inside. Version and extensions, by contrast, wrap full encodings.
            if (IssuerUniqueId != null)
            {
                values.Add(new Unknown(1, contextSpecific, false, false, new BitString(IssuerUniqueId).GetContents()));
            }
            if (SubjectUniqueId != null)
            {
                values.Add(new Unknown(2, contextSpecific, false, false, new BitString(SubjectUniqueId).GetContents()));
            }
            // A non-null Extensions must have a non-null Value, or this throws.
            if (Extensions != null)
            {
                values.Add(new Unknown(3, contextSpecific, true, false, Extensions.Value.GetBytes()));
            }
            return new Sequence(values.ToArray());
        }

        public static TbsCertificate FromAsn1(Any any)
        {
            var sequence = any as Sequence;
            if (sequence == null)
            {
                return null;
            }
            // SourceAsn keeps the sequence exactly as it was read. ToAsn1 does not use it, so
            // re-encoding always rebuilds from the fields.
            var tbs = new TbsCertificate { SourceAsn = sequence };
            var values = new List<Any>();
            // Context-specific elements are taken out by tag wherever they appear, and tags other
            // than 0–3 are dropped. All other elements go into values in order, so positions 0–5
            // are always serial through public key info, whether or not a version was present.
            foreach (Any value in sequence.Values)
            {
                var tagged = value as Unknown;
                if (tagged != null && tagged.Klass == (int)UniversalClass.ContextSpecific)
                {
                    int tag;
                    if (tagged.Tag == 0)
                    {
                        // The unwrapped tag is not used. Content that is not an INTEGER leaves the
                        // version at 0.
                        var version = Unknown.Unwrap(tagged, out tag) as Integer;
                        tbs.Version = version == null ? 0 : version.ToInt32();
                    }
                    else if (tagged.Tag == 1)
                    {
                        // Implicit tagging leaves the BIT STRING's contents as the tagged value,
                        // so they are parsed directly, without a BIT STRING header.
                        tbs.IssuerUniqueId = BitString.ParseContents(tagged.Value).Value;
                    }
                    else if (tagged.Tag == 2)
                    {
                        tbs.SubjectUniqueId = BitString.ParseContents(tagged.Value).Value;
                    }
                    else if (tagged.Tag == 3)
                    {
                        tbs.Extensions = new Extensions(Unknown.Unwrap(tagged, out tag));
                    }
                }
                else
                {
                    values.Add(value);
                }
            }
            // Fewer than six untagged elements, or a serial that is not an INTEGER, gives null.
            // The other five fields are parsed without checks and may come out null.
            if (values.Count < 6 || !(values[0] is Integer))
            {
                return null;
            }
            // The serial is kept as bytes, so values too long for an int are preserved.
            tbs.SerialNumber = ((Integer)values[0]).Value;
            tbs.SignatureAlgorithm = AlgorithmIdentifier.FromAsn1(values[1]);
            tbs.Issuer = Name.FromAsn1(values[2]);
            tbs.Validity = Validity.FromAsn1(values[3]);
            tbs.Subject = Name.FromAsn1(values[4]);
            tbs.SubjectPublicKeyInfo = SubjectPublicKeyInfo.FromAsn1(values[5]);
            return tbs;
        }
    }

    /// <summary>
    /// Certificate (RFC 5280 section 4.1): the signed part, the signature algorithm and the signature.
    /// </summary>
    internal class Certificate
    {
        public TbsCertificate TbsCertificate { get; set; }

        /// <summary>
        /// X.509 requires this to match TbsCertificate.SignatureAlgorithm, but nothing here
        /// enforces it.
        /// </summary>
        public AlgorithmIdentifier SignatureAlgorithm { get; set; }

        public byte[] Signature { get; set; }

        public Sequence ToAsn1()
        {
            // Signature is written exactly as given; nothing here computes it or checks it against
            // the TBS encoding.
            return new Sequence(new Any[] { TbsCertificate.ToAsn1(), SignatureAlgorithm.ToAsn1(), new BitString(Signature) });
        }

        public static Certificate FromAsn1(Sequence sequence)
        {
            // Only the outer shape is checked. TbsCertificate and SignatureAlgorithm can still be
            // null in the returned object.
            if (sequence == null || sequence.Values.Length < 3 || !(sequence.Values[2] is BitString))
            {
                return null;
            }
            return new Certificate
            {
                TbsCertificate = TbsCertificate.FromAsn1(sequence.Values[0]),
                SignatureAlgorithm = AlgorithmIdentifier.FromAsn1(sequence.Values[1]),
                Signature = ((BitString)sequence.Values[2]).Value
            };
        }
    }
}
