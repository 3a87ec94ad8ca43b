/*
 * Writes and reads JSON text by hand, with no document model: each value type has a Serialize and
 * Deserialize pair, and objects, arrays and dictionaries are built from values the caller has
 * already turned into JSON. Reading works on raw text: ReadObject and ReadArray split one level
 * into member or element texts with ReadRawValue, and callbacks or the value deserializers parse
 * those further, so nested data is scanned again at each level. All reading shares one cursor
 * passed by ref through SkipWhitespace, Peek, Expect and ReadString, and malformed or truncated
 * input ends in FormatException. A C# null and the JSON literal null map onto each other
 * throughout.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Converts values, objects, arrays and maps to and from JSON text.
	/// Objects are written from a dictionary of already-serialized values; on the way back each
	/// member's raw JSON is handed to a callback.
	/// </summary>
	public static class JsonSerializer
	{
		private const string Null = "null";

		#region Values

		public static string SerializeString(string value)
		{
			if (value == null)
			{
				return Null;
			}
			// Sized for the common case of no escapes plus the two quotes.
			var sb = new StringBuilder(value.Length + 2);
			sb.Append('"');
			foreach (var c in value)
			{
				switch (c)
				{
					case '"': sb.Append("\\\""); break;
					case '\\': sb.Append("\\\\"); break;
					case '\b': sb.Append("\\b"); break;
					case '\f': sb.Append("\\f"); break;
					case '\n': sb.Append("\\n"); break;
					case '\r': sb.Append("\\r"); break;
					case '\t': sb.Append("\\t"); break;
					default:
						if (c < ' ')
						{
							sb.Append("\\u").Append(((int)c).ToString("x4"));
						}
						else
						{
							sb.Append(c);
						}
						break;
				}
			}
			sb.Append('"');
			return sb.ToString();
		}

		public static string DeserializeString(string valueJson)
		{
			if (IsNull(valueJson))
			{
				return null;
			}
			var index = 0;
			// Only leading whitespace is skipped; text after the closing quote is ignored.
			SkipWhitespace(valueJson, ref index);
			return ReadString(valueJson, ref index);
		}

		public static string SerializeLong(long? value)
		{
			return value.HasValue ? value.Value.ToString(CultureInfo.InvariantCulture) : Null;
		}

		public static long? DeserializeLong(string valueJson)
		{
			if (IsNull(valueJson))
			{
				return null;
			}
			// The Integer style allows surrounding whitespace and a leading sign but no decimal
			// point, so 1.0 throws FormatException, and out-of-range values throw
			// OverflowException.
			return long.Parse(valueJson.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture);
		}

		public static string SerializeInteger(int? value)
		{
			return value.HasValue ? value.Value.ToString(CultureInfo.InvariantCulture) : Null;
		}

		public static int? DeserializeInteger(string valueJson)
		{
			if (IsNull(valueJson))
			{
				return null;
			}
			return int.Parse(valueJson.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture);
		}

		public static string SerializeDouble(double? value)
		{
			// The R format writes text that parses back to the same double.
			return value.HasValue ? value.Value.ToString("R", CultureInfo.InvariantCulture) : Null;
		}

		public static double? DeserializeDouble(string valueJson)
		{
			if (IsNull(valueJson))
			{
				return null;
			}
			return double.Parse(valueJson.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture);
		}

		public static string SerializeBoolean(bool? value)
		{
			return value.HasValue ? (value.Value ? "true" : "false") : Null;
		}

		public static bool? DeserializeBoolean(string valueJson)
		{
			if (IsNull(valueJson))
			{
				return null;
			}
			var s = valueJson.Trim();
			// Only lowercase true and false are accepted; True throws.
			if (s == "true")
			{
				return true;
			}
			if (s == "false")
			{
				return false;
			}
			throw new FormatException("Invalid JSON boolean: " + s);
		}

		public static string SerializeLongArray(long[] values)
		{
			if (values == null)
			{
				return Null;
			}
			var items = new string[values.Length];
			for (var i = 0; i < values.Length; i++)
			{
				items[i] = SerializeLong(values[i]);
			}
			return "[" + string.Join(",", items) + "]";
		}

		public static long[] DeserializeLongArray(string valueJson)
		{
			var items = ReadArray(valueJson);
			if (items == null)
			{
				return null;
			}
			var values = new long[items.Count];
			for (var i = 0; i < values.Length; i++)
			{
				// A JSON null element makes DeserializeLong return null, and .Value then throws
				// InvalidOperationException.
				values[i] = DeserializeLong(items[i]).Value;
			}
			return values;
		}

		#endregion

		#region Objects, arrays and maps

		/// <summary>
		/// Writes an object; the callback fills the map of member names to their JSON values.
		/// </summary>
		public static string SerializeObject<T>(T value, Action2<T, Dictionary<string, string>> serializeProperties)
		{
			// For a non-nullable value type T this test is always false.
			if (value == null)
			{
				return Null;
			}
			var jsonObject = new Dictionary<string, string>();
			// The callback stores already-serialized JSON in each entry, and WriteObject copies
			// those values without checking them.
			serializeProperties(value, jsonObject);
			return WriteObject(jsonObject);
		}

		/// <summary>
		/// Reads an object; the creator makes the instance and the callback gets each member's
		/// name and raw JSON value.
		/// </summary>
		public static T DeserializeObject<T>(string valueJson, Function0<T> creator, Action3<T, string, string> deserializeProperty)
		{
			var members = ReadObject(valueJson);
			if (members == null)
			{
				// The creator runs only when the text is an object, so a JSON null never produces
				// an instance.
				return default(T);
			}
			var value = creator();
			foreach (var member in members)
			{
				// Members arrive in text order, and a repeated name reaches the callback once per
				// occurrence.
				deserializeProperty(value, member.Key, member.Value);
			}
			return value;
		}

		public static string SerializeObjectArray<T>(T[] values, Function1<T, string> serializer)
		{
			if (values == null)
			{
				return Null;
			}
			var items = new string[values.Length];
			for (var i = 0; i < values.Length; i++)
			{
				items[i] = serializer(values[i]);
			}
			return "[" + string.Join(",", items) + "]";
		}

		public static List<T> DeserializeObjectArray<T>(string valueJson, Function1<string, T> deserializer)
		{
			var items = ReadArray(valueJson);
			if (items == null)
			{
				return null;
			}
			var values = new List<T>(items.Count);
			foreach (var item in items)
			{
				values.Add(deserializer(item));
			}
			return values;
		}

		public static string SerializeDictionary<T>(Dictionary<string, T> values, Function1<T, string> serializer)
		{
			if (values == null)
			{
				return Null;
			}
			var jsonObject = new Dictionary<string, string>();
			foreach (var pair in values)
			{
				jsonObject[pair.Key] = serializer(pair.Value);
			}
			return WriteObject(jsonObject);
		}

		public static Dictionary<string, T> DeserializeDictionary<T>(string valueJson, Function0<Dictionary<string, T>> creator, Function1<string, T> deserializer)
		{
			var members = ReadObject(valueJson);
			if (members == null)
			{
				return null;
			}
			var values = creator();
			foreach (var member in members)
			{
				// A repeated key keeps its last value, since the indexer overwrites.
				values[member.Key] = deserializer(member.Value);
			}
			return values;
		}

		#endregion

		#region Reading and writing

		private static bool IsNull(string valueJson)
		{
			// The text is trimmed first, so null with surrounding whitespace also counts.
			return valueJson == null || valueJson.Trim() == Null;
		}

		private static string WriteObject(Dictionary<string, string> jsonObject)
		{
			var sb = new StringBuilder();
			sb.Append('{');
			var first = true;
			foreach (var pair in jsonObject)
			{
				if (!first)
				{
					sb.Append(',');
				}
				first = false;
				sb.Append(SerializeString(pair.Key));
				sb.Append(':');
				// A C# null becomes the literal null; keys are escaped, but values are written
				// verbatim.
				sb.Append(pair.Value ?? Null);
			}
			sb.Append('}');
			return sb.ToString();
		}

		// Members of an object in their order, each value as its raw JSON; null for a JSON null.
		private static List<KeyValuePair<string, string>> ReadObject(string json)
		{
			if (IsNull(json))
			{
				return null;
			}
			var members = new List<KeyValuePair<string, string>>();
			var index = 0;
			SkipWhitespace(json, ref index);
			Expect(json, ref index, '{');
			SkipWhitespace(json, ref index);
			// An empty object returns here, before the loop that would otherwise demand a quoted
			// name.
			if (Peek(json, index) == '}')
			{
				return members;
			}
			while (true)
			{
				SkipWhitespace(json, ref index);
				var name = ReadString(json, ref index);
				SkipWhitespace(json, ref index);
				Expect(json, ref index, ':');
				SkipWhitespace(json, ref index);
				members.Add(new KeyValuePair<string, string>(name, ReadRawValue(json, ref index)));
				SkipWhitespace(json, ref index);
				// After a comma the loop demands another name, so a trailing comma as in {"a":1,}
				// throws; text after the closing brace is never read.
				if (Peek(json, index) == ',')
				{
					index++;
					continue;
				}
				Expect(json, ref index, '}');
				return members;
			}
		}

		// Elements of an array, each as its raw JSON; null for a JSON null.
		private static List<string> ReadArray(string json)
		{
			if (IsNull(json))
			{
				return null;
			}
			var items = new List<string>();
			var index = 0;
			SkipWhitespace(json, ref index);
			Expect(json, ref index, '[');
			SkipWhitespace(json, ref index);
			// Handled before the loop, which would otherwise try to read a value at the bracket
			// and throw.
			if (Peek(json, index) == ']')
			{
				return items;
			}
			while (true)
			{
				SkipWhitespace(json, ref index);
				items.Add(ReadRawValue(json, ref index));
				SkipWhitespace(json, ref index);
				if (Peek(json, index) == ',')
				{
					index++;
					continue;
				}
				// Text after the closing bracket is left unread.
				Expect(json, ref index, ']');
				return items;
			}
		}

		// Reads one value of any kind and returns its text unchanged.
		private static string ReadRawValue(string json, ref int index)
		{
			var start = index;
			var c = Peek(json, index);
			if (c == '"')
			{
				// Strings are consumed with ReadString so that escaped quotes do not end the value
				// early.
				ReadString(json, ref index);
			}
			else if (c == '{' || c == '[')
			{
				// Braces and brackets are counted together, and the scan ends when the nesting
				// returns to zero: for {"a":[1]} depth goes 1, 2, 1, 0 and the value ends after
				// the final brace; strings are skipped whole, so brackets inside them do not
				// count.
				var depth = 0;
				do
				{
					c = Peek(json, index);
					if (c == '"')
					{
						ReadString(json, ref index);
						// This continue jumps to the while test; depth is at least 1 here because
						// the first character opened it.
						continue;
					}
					if (c == '{' || c == '[')
					{
						depth++;
					}
					else if (c == '}' || c == ']')
					{
						depth--;
					}
					index++;
				}
				while (depth > 0);
			}
			else
			{
				// Numbers, true, false and null are taken up to the next delimiter without
				// checking their spelling, so a bad token such as tru only fails in the value
				// deserializer.
				while (index < json.Length && ",}] \t\r\n".IndexOf(json[index]) < 0)
				{
					index++;
				}
				if (index == start)
				{
					// Reached when a value is missing, e.g. at the second comma of [1,,2].
					throw new FormatException("Invalid JSON at position " + index + ".");
				}
			}
			return json.Substring(start, index - start);
		}

		private static string ReadString(string json, ref int index)
		{
			Expect(json, ref index, '"');
			var sb = new StringBuilder();
			while (true)
			{
				// Peek throws when the text runs out, so an unterminated string ends in
				// FormatException.
				var c = Peek(json, index++);
				if (c == '"')
				{
					return sb.ToString();
				}
				if (c != '\\')
				{
					sb.Append(c);
					continue;
				}
				c = Peek(json, index++);
				switch (c)
				{
					case 'b': sb.Append('\b'); break;
					case 'f': sb.Append('\f'); break;
					case 'n': sb.Append('\n'); break;
					case 'r': sb.Append('\r'); break;
					case 't': sb.Append('\t'); break;
					case 'u':
						// Checked first so that a short escape gives FormatException rather than
						// an exception from Substring.
						if (index + 4 > json.Length)
						{
							throw new FormatException("Invalid JSON escape at position " + index + ".");
						}
						sb.Append((char)int.Parse(json.Substring(index, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture));
						index += 4;
						break;
					// Any other escaped character stands for itself, which covers \", \\ and \/.
					default: sb.Append(c); break;
				}
			}
		}

		private static char Peek(string json, int index)
		{
			// Turns reading past the end into FormatException, so every truncated input fails the
			// same way.
			if (index >= json.Length)
			{
				throw new FormatException("Unexpected end of JSON.");
			}
			return json[index];
		}

		private static void Expect(string json, ref int index, char c)
		{
			if (Peek(json, index) != c)
			{
				throw new FormatException("Expected '" + c + "' at position " + index + " of JSON.");
			}
			index++;
		}

		private static void SkipWhitespace(string json, ref int index)
		{
			// Uses char.IsWhiteSpace, which accepts more characters than the four JSON whitespace
			// characters.
			while (index < json.Length && char.IsWhiteSpace(json[index]))
			{
				index++;
			}
		}

		#endregion
	}
}
