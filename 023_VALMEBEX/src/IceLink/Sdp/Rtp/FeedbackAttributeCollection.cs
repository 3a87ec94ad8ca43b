/*
 * Keeps feedback attributes unique by a string key built from type, subtype and payload type.
 * Adding, removing and looking up all build that key the same way, so they agree on which
 * attributes count as the same one. Adding a duplicate keeps the stored attribute and returns
 * false.
 */
using System;
using System.Collections.Generic;

using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtcp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
	internal class FeedbackAttributeCollection
	{
		private Dictionary<string, FeedbackAttribute> _Attributes = new Dictionary<string, FeedbackAttribute>();

		public FeedbackAttributeCollection()
		{
		}

		public bool AddAttribute(FeedbackAttribute attribute)
		{
			string key = CalculateFeedbackAttributeKey(attribute.PayloadType, attribute.Type, attribute.SubType);

			//If it's already in there, return false, no changes.
			if (!_Attributes.ContainsKey(key))
			{
				_Attributes.Add(key, attribute);
				return true;
			}
			else
			{
				return false;
			}
		}

		public bool Remove(FeedbackAttribute attribute)
		{
			string key = CalculateFeedbackAttributeKey(attribute.PayloadType, attribute.Type, attribute.SubType);
			return _Attributes.Remove(key);
		}

		public void Clear()
		{
			_Attributes.Clear();
		}

		/// <summary>
		/// Copies the values into a new array, so changing the returned array does not change the
		/// collection.
		/// </summary>
		public FeedbackAttribute[] ToArray()
		{
			var result = new List<FeedbackAttribute>();

			foreach (var att in _Attributes.Values)
			{
				result.Add(att);
			}

			return result.ToArray();
		}

		public bool TryGetFeedbackAttribute(int payloadType, string feedbackAttributeType, string subType, out FeedbackAttribute feedbackAttribute)
		{
			FeedbackAttribute att = null;

			string key = CalculateFeedbackAttributeKey(payloadType, feedbackAttributeType, subType);

			if (_Attributes.TryGetValue(key, out att))
			{
				feedbackAttribute = att;
				return true;
			}

			feedbackAttribute = null;
			return false;
		}

		private string CalculateFeedbackAttributeKey(int payloadType, string feedbackAttributeType, string subType)
		{
			// A null or empty type or subtype both become "null", so they give the same key; for
			// example type "nack", no subtype and payload 96 give "nack&null&96".
			string safeType = String.IsNullOrEmpty(feedbackAttributeType) ? "null" : feedbackAttributeType;
			string safeSubType = String.IsNullOrEmpty(subType) ? "null" : subType;
			string payload = payloadType.ToString();

			return String.Concat(safeType, "&", safeSubType, "&", payload);
		}
	}
}
