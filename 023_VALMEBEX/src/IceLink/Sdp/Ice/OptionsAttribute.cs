/*
 * Holds an ICE options attribute as an ordered list of option tags, read from and written to a
 * space-separated tag string. FromAttributeValue splits the value on single spaces and keeps each
 * token that OptionTag.Parse turns into a tag. GetAttributeValue joins the tags' ToString results
 * back with single spaces. TrickleOptionSet reads and edits the same Tags list, so a change made
 * through it shows up in the next encoding.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Sdp.Ice
{
    /// <summary>
    /// A class for parsing and encoding ICE options attributes (a=ice-options of draft-ietf-mmusic-ice).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class OptionsAttribute : Attribute
    {
        /// <summary>
        /// Create an ICE options attribute.
        /// </summary>
        /// <param name="tags">The options tags.</param>
        public OptionsAttribute(List<OptionTag> tags)
            : this()
        {
            // A null argument is replaced by an empty list, so the attribute starts with a list it
            // can enumerate and add to.
            if (tags == null)
            {
                tags = new List<OptionTag>();
            }
            Tags = tags;
        }

        private OptionsAttribute()
        {
            AttributeType = AttributeType.IceOptionsAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new OptionsAttribute FromAttributeValue(string value)
        {
            string[] tagTokens = value.Split(' ');
            List<OptionTag> tags = new List<OptionTag>();
            foreach (string tagToken in tagTokens)
            {
                OptionTag optionTag = OptionTag.Parse(tagToken);
                // Tokens for which OptionTag.Parse returns null are dropped, so they are absent
                // from the re-encoded value.
                if (optionTag != null)
                {
                    tags.Add(optionTag);
                }
            }

            return new OptionsAttribute()
            {
                Tags = tags
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            // Tags can be set to null through the public setter, and that case encodes as an empty
            // value.
            if (Tags == null)
            {
                return "";
            }
            int tagCount = Tags.Count;
            string[] tagStrs = new string[tagCount];
            for (int i = 0; i < tagCount; i++)
            {
                tagStrs[i] = Tags[i].ToString();
            }
            // For example, two tags whose ToString results are "trickle" and "x" encode as
            // "trickle x", and an empty list yields "".
            return string.Join(" ", tagStrs);
        }

        private List<OptionTag> _Tags = new List<OptionTag>();
        /// <summary>
        /// The options tags.
        /// </summary>
        public List<OptionTag> Tags
        {
            get
            {
                return _Tags;
            }
            set
            {
                _Tags = value;
            }
        }

        /// <summary>
        /// Whether or not the trickle ICE option tag is set.
        /// </summary>
        public bool TrickleOptionSet
        {
            get
            {
                // The scan matches on the tag's Type, not its text, so any tag whose Type is
                // Trickle counts.
                foreach (OptionTag tag in Tags)
                {
                    if (tag.Type == OptionTagType.Trickle)
                    {
                        return true;
                    }
                }
                return false;
            }
            set
            {
                if (value)
                {
                    // Setting true is idempotent: the loop returns early when a trickle tag is
                    // already present, so at most one tag is added per call.
                    foreach (OptionTag tag in Tags)
                    {
                        if (tag.Type == OptionTagType.Trickle)
                        {
                            // exists
                            return;
                        }
                    }
                    // doesn't exist - add
                    Tags.Add(new TrickleIceOptionTag());
                }
                else
                {
                    // When several trickle tags exist, the loop keeps overwriting trickleTag, so
                    // only the last one is removed. With none, trickleTag stays null and
                    // List.Remove finds no match, which leaves Tags unchanged.
                    OptionTag trickleTag = null;
                    foreach (OptionTag tag in Tags)
                    {
                        if (tag.Type == OptionTagType.Trickle)
                        {
                            trickleTag = tag;
                        }
                    }

                    Tags.Remove(trickleTag);
                }
            }
        }
    }
}
