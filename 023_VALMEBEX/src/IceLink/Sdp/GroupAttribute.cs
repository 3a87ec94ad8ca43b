using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://tools.ietf.org/html/rfc5888">RFC 5888 GroupAttribute</see>
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class BundleGroup {
        /// <summary>
        /// Bundle-only group
        /// </summary>
        public bool BundleOnly {
            get;
            private set;
        }

        /// <summary>
        /// Gets or sets the tagged m-section
        /// </summary>
        public MediaDescription TaggedMSection {
            get;
            set;
        }

        private List<MediaDescription> _MediaDescriptions = new List<MediaDescription>();

        /// <summary>
        /// Gets the list of media descriptions.
        /// </summary>
        /// <value>The list of media descriptions.</value>
        public MediaDescription[] MediaDescriptions {
            get {
                return _MediaDescriptions.ToArray();
            }
        }

        /// <summary>
        /// Add a media description to the bundle.
        /// </summary>
        /// <param name="mediaDescription">the media description to add.</param>
        /// <exception cref="Exception">Thrown if the media description has no MSID.</exception>
        public void AddMediaDescription(MediaDescription mediaDescription) {
            // The description is added to the list before the MSID check, so it stays in the group
            // even when the method throws.
            _MediaDescriptions.Add(mediaDescription);
            // The first description added becomes the tagged m-section unless one was set earlier.
            if (TaggedMSection == null) {
                TaggedMSection = mediaDescription;
            }
            var msidAttr = mediaDescription.GetMediaStreamIdentifierAttribute();
            if (msidAttr == null) {
                throw new Exception("SDP Media Stream Identifier Attribute missing for media description in bundle group.");
            }
            _Mids.Add(msidAttr.IdentificationTag);
            // A single bundle-only member marks the whole group as bundle-only; nothing clears the
            // flag later.
            if (mediaDescription.BundleOnly) {
                BundleOnly = true;
            }
        }

        private List<string> _Mids = new List<string>();

        /// <summary>
        /// Gets the mids of the media descriptions
        /// </summary>
        public string[] Mids {
            get {
                return _Mids.ToArray();
            }
        }

        /// <summary>
        /// Gets the bundle type
        /// </summary>
        public GroupSemanticsType GroupType {
            get;
            private set;
        }

        /// <summary>
        /// Contructs the bundle group.
        /// </summary>
        public BundleGroup(GroupSemanticsType groupType) {
            GroupType = groupType;
        }
    }

    /// <summary>
    /// <see href="http://tools.ietf.org/html/rfc5888">RFC 5888 GroupAttribute</see>
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class GroupAttribute : Attribute {
        /// <summary>
        /// Groups Ids
        /// </summary>
        /// <value>Groups Ids</value>
        public string[] Ids {
            get;
            private set;
        }

        /// <summary>
        /// Group Semantics
        /// </summary>
        /// <value></value>
        public GroupSemanticsType Semantics {
            get;
            private set;
        }

        /// <summary>
        /// Initilizes a new instance of the <see cref="GroupAttribute"/> class.
        /// </summary>
        /// <param name="type">Group Semantics type</param>
        /// <param name="ids">List of media stream ids to group</param>
        public GroupAttribute(GroupSemanticsType type, string[] ids) {
            Semantics = type;
            Ids = ids;
            AttributeType = AttributeType.GroupAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets a group attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static GroupAttribute FromAttributeValue(string value) {
            // The first token is the semantics and every later token is an id, e.g. "BUNDLE 0 1"
            // gives Bundling with ids ["0","1"].
            var parts = value.Split(' ');
            var semanticsStr = parts[0];

            GroupSemanticsType semantics = GroupSemanticsType.Unknown;
            var ids = new string[parts.Length - 1];

            if(semanticsStr == "BUNDLE") {
                semantics = GroupSemanticsType.Bundling;
            }
            else if(semanticsStr == "FID") {
                semantics = GroupSemanticsType.FlowIdentification;
            }
            else if(semanticsStr == "LS") {
                semantics = GroupSemanticsType.LipSynchronization;
            }
            else {
                semantics = GroupSemanticsType.Unknown;
            }

            for(int i = 1; i < parts.Length; i++) {
                ids[i-1] = parts[i];
            }
            return new GroupAttribute(semantics, ids);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            // Unknown semantics are written as an empty string, so the value then begins with a
            // space before the first id.
            var value = "";

            if(Semantics == GroupSemanticsType.Bundling) {
                value = "BUNDLE";
            }
            else if(Semantics == GroupSemanticsType.FlowIdentification) {
                value = "FID";
            }
            else if(Semantics == GroupSemanticsType.LipSynchronization) {
                value = "LS";
            }
            else {
                value = "";
            }
            foreach(var id in Ids) {
                value += " " + id;
            }

            return value;
        }
    }
}
