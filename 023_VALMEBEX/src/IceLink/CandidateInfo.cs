/*
 * Carries one network candidate's address, ports, protocols, type and priority as a report that
 * round-trips through JSON. A report can be built from a stats snapshot, either in full or
 * relative to the previous snapshot. Fields left null are omitted from the JSON, so a relative
 * report carries only the values it sets. Single reports and arrays go through JsonSerializer
 * callbacks that reach the protected SerializeProperties and DeserializeProperties chain, which
 * adds candidate keys on top of the base class's own.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CandidateInfo : Info
    {
        #region Properties

        public String IPAddress
        {
            get;
            set;
        }

        public Int32? Port
        {
            get;
            set;
        }

        public String RelatedIPAddress
        {
            get;
            set;
        }

        public Int32? RelatedPort
        {
            get;
            set;
        }

        public String Protocol
        {
            get;
            set;
        }

        public String RelayProtocol
        {
            get;
            set;
        }

        public String Type
        {
            get;
            set;
        }

        public Int64? Priority
        {
            get;
            set;
        }


        #endregion

        #region Constructors

        /// <summary>
        /// FromJson starts from this empty report and fills it key by key.
        /// </summary>
        public CandidateInfo()
        {
        }

        /// <summary>
        /// With no previous snapshot every field is copied. Otherwise addresses, ports and priority
        /// are passed with both old and new values to the Process helpers. Protocol, relay protocol
        /// and type become null when unchanged and are converted to text when they differ, so
        /// unchanged ones drop out of the JSON.
        /// </summary>
        internal CandidateInfo(CandidateStats stats, CandidateStats lastStats)
        {
            Id = stats.Id;

            bool first = lastStats == null;

            IPAddress = first ? stats.IPAddress : ProcessString(stats.IPAddress, lastStats.IPAddress);
            Port = first ? (Int32?)stats.Port : ProcessInteger(stats.Port, lastStats.Port);
            Priority = first ? (Int64?)stats.Priority : ProcessLong(stats.Priority, lastStats.Priority);
            // For example, if both snapshots carry the same protocol, Protocol stays null and no
            // "protocol" key is written; if it changed, the new value's text is stored.
            Protocol = !first && stats.Protocol == lastStats.Protocol ? null : CandidateUtility.ProtocolTypeToString(stats.Protocol);
            RelatedIPAddress = first ? stats.RelatedIPAddress : ProcessString(stats.RelatedIPAddress, lastStats.RelatedIPAddress);
            RelatedPort = first ? (Int32?)stats.RelatedPort : ProcessInteger(stats.RelatedPort, lastStats.RelatedPort);
            RelayProtocol = !first && stats.RelayProtocol == lastStats.RelayProtocol ? null : CandidateUtility.ProtocolTypeToString(stats.RelayProtocol);
            Type = !first && stats.Type == lastStats.Type ? null : CandidateUtility.TypeToString(stats.Type);
        }

        #endregion

        #region JSON Methods

        public String ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// The callback hands the serializer's key/value dictionary to SerializeProperties, so the
        /// base keys and the candidate keys land in one object.
        /// </summary>
        public static String ToJson(CandidateInfo candidateReport)
        {
            return JsonSerializer.SerializeObject(candidateReport, (obj, jsonObject) =>
            {
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// The factory supplies the empty report, and each parsed key with its raw JSON value is
        /// routed to DeserializeProperties.
        /// </summary>
        public static CandidateInfo FromJson(String candidateReportJson)
        {
            return JsonSerializer.DeserializeObject(candidateReportJson, () =>
            {
                return new CandidateInfo();
            }, (obj, key, valueJson) =>
            {
                obj.DeserializeProperties(key, valueJson);
            });
        }

        public static String ToJsonArray(CandidateInfo[] candidateReports)
        {
            return JsonSerializer.SerializeObjectArray<CandidateInfo>(candidateReports, ToJson);
        }

        /// <summary>
        /// A null list from the serializer is passed on as null rather than as an empty array.
        /// </summary>
        public static CandidateInfo[] FromJsonArray(String candidateReportsJson)
        {
            List<CandidateInfo> candidateReports = JsonSerializer.DeserializeObjectArray(candidateReportsJson, FromJson);
            if (candidateReports == null)
            {
                return null;
            }
            return candidateReports.ToArray();
        }

        /// <summary>
        /// Each optional field is written only when set, so after a round trip a null field and a
        /// missing key look the same.
        /// </summary>
        protected override void SerializeProperties(Dictionary<String, String> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            if (IPAddress != null)
            {
                jsonObject["ipAddress"] = JsonSerializer.SerializeString(IPAddress);
            }
            if (Port.HasValue)
            {
                jsonObject["port"] = JsonSerializer.SerializeInteger(Port);
            }
            if (RelatedIPAddress != null)
            {
                jsonObject["relatedIPAddress"] = JsonSerializer.SerializeString(RelatedIPAddress);
            }
            if (RelatedPort.HasValue)
            {
                jsonObject["relatedPort"] = JsonSerializer.SerializeInteger(RelatedPort);
            }
            if (Protocol != null)
            {
                jsonObject["protocol"] = JsonSerializer.SerializeString(Protocol);
            }
            if (RelayProtocol != null)
            {
                jsonObject["relayProtocol"] = JsonSerializer.SerializeString(RelayProtocol);
            }
            if (Type != null)
            {
                jsonObject["type"] = JsonSerializer.SerializeString(Type);
            }
            if (Priority.HasValue)
            {
                jsonObject["priority"] = JsonSerializer.SerializeLong(Priority);
            }
        }

        protected override void DeserializeProperties(String key, String valueJson)
        {
            // The base class sees every key first; the switch then picks up the candidate-specific
            // keys and ignores all others.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "ipAddress":
                    IPAddress = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "port":
                    Port = JsonSerializer.DeserializeInteger(valueJson);
                    break;
                case "relatedIPAddress":
                    RelatedIPAddress = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "relatedPort":
                    RelatedPort = JsonSerializer.DeserializeInteger(valueJson);
                    break;
                case "protocol":
                    Protocol = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "relayProtocol":
                    RelayProtocol = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "type":
                    Type = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "priority":
                    Priority = JsonSerializer.DeserializeLong(valueJson);
                    break;
                default:
                    break;
            }
        }

        #endregion
    }
}
