namespace VALMEBEX.IceLink.Dtmf
{
	/// <summary>
	/// DTMF tone.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Tone
	{
		/// <summary>
		/// Holds the value (same as event for RFC 4733 events).
		/// </summary>
		public string Value { get; private set; }
		/// <summary>
		/// Holds the duration.
		/// </summary>
		public int Duration { get; internal set; }
		/// <summary>
		/// RemainingDuration tracks how much of the tone is still unsent; the Sender lowers it as
		/// it sends slices.
		/// </summary>
		internal long Timestamp { get; set; }
		internal int RemainingDuration { get; set; }

		private Tone()
		{
		}

		/// <summary>
		/// Constructor. Uses a default duration of 100ms.
		/// </summary>
		public Tone(string value)
			: this(value, 100)
		{

		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public Tone(string value, int duration)
		{
			this.Value = value;
			this.Duration = duration;
			this.RemainingDuration = duration;
		}

		/// <summary>
		/// Clone and use original duration.
		/// </summary>
		public Tone Clone()
		{
			return this.Clone(this.Duration);
		}

		/// <summary>
		/// Clone with new duration.
		/// </summary>
		public Tone Clone(int duration)
		{
			return new Tone(this.Value, duration);
		}

		/// <summary>
		/// Convert to JSON.
		/// </summary>
		public string ToJson()
		{
			return Tone.ToJson(this);
		}

		/// <summary>
		/// Convert to JSON.
		/// </summary>
		public static string ToJson(Tone tone)
		{
			return JsonSerializer.SerializeObject<Tone>(tone, (obj, jsonObj) =>
			{
				jsonObj["value"] = JsonSerializer.SerializeString(obj.Value);
				jsonObj["duration"] = JsonSerializer.SerializeInteger(obj.Duration);
			});
		}

		/// <summary>
		/// Convert from JSON.
		/// </summary>
		/// <param name="toneJson"></param>
		/// <returns></returns>
		public static Tone FromJson(string toneJson)
		{
			return JsonSerializer.DeserializeObject<Tone>(toneJson, () =>
			{
				// The private constructor leaves the value and duration unset until the JSON keys
				// fill them, and RemainingDuration stays 0.
				return new Tone();
			},
			(tone, key, valueJson) =>
			{
				switch (key)
				{
					case "value":
						tone.Value = JsonSerializer.DeserializeString(valueJson);
						break;
					case "duration":
						// Unknown JSON keys are ignored.
						tone.Duration = (int)JsonSerializer.DeserializeInteger(valueJson);
						break;
				}
			});
		}

		/// <summary>
		/// Converts an array of tones to a JSON array.
		/// </summary>
		/// <param name="tones"></param>
		/// <returns></returns>
		public static string ToJsonArray(Tone[] tones)
		{
			return JsonSerializer.SerializeObjectArray<Tone>(tones, (tone) =>
			{
				return Tone.ToJson(tone);
			});
		}

		/// <summary>
		/// Converts a JSON array of tones to an array of Tones.
		/// </summary>
		/// <param name="tonesJson"></param>
		public static Tone[] FromJsonArray(string tonesJson)
		{
			System.Collections.Generic.List<Tone> tones = JsonSerializer.DeserializeObjectArray<Tone>(tonesJson, (toneJson) =>
			{
				return Tone.FromJson(toneJson);
			});
			if (tones == null)
			{
				// Null JSON input gives null rather than an empty array.
				return null;
			}
			return tones.ToArray();
		}

		/// <summary>
		/// Convert to packet.
		/// </summary>
		public Packet ToPacket(int clockRate)
		{
			// Durations are in milliseconds here and in clock units in packets, e.g. 100ms at 8000
			// Hz is 800 units.
			return new Packet()
			{
				EventCode = Tone.EventCodeFromValue(this.Value),
				Duration = (this.Duration * clockRate) / 1000
			};
		}

		/// <summary>
		/// Convert from packet.
		/// </summary>
		public static Tone FromPacket(Packet packet, int clockRate)
		{
			// Integer division rounds down, e.g. 801 units at 8000 Hz give 100ms.
			return new Tone(Tone.ValueFromEventCode(packet.EventCode), (packet.Duration * 1000) / clockRate);
		}

		/// <summary>
		/// String representation.
		/// </summary>
		public override string ToString()
		{
			if (this.Value == VALMEBEX.IceLink.Dtmf.Tone.EmptyValue)
			{
				return string.Format("[empty] ({0}ms)", this.Duration.ToString());
			}
			else if (this.Value == VALMEBEX.IceLink.Dtmf.Tone.PauseValue)
			{
				return string.Format("[pause] ({0}ms)", this.Duration.ToString());
			}
			return string.Format("{0} ({1}ms)", this.Value, this.Duration.ToString());
		}

		/// <summary>
		/// Empty value.
		/// </summary>
		public static string EmptyValue
		{
			get
			{
				// The empty value marks gaps between tones; it is never sent.
				return "";
			}
		}

		/// <summary>
		/// Pause value.
		/// </summary>
		public static string PauseValue
		{
			get
			{
				return ",";
			}
		}

		/// <summary>
		/// Zero value.
		/// </summary>
		public static string ZeroValue
		{
			get
			{
				return "0";
			}
		}

		/// <summary>
		/// One value.
		/// </summary>
		public static string OneValue
		{
			get
			{
				return "1";
			}
		}

		/// <summary>
		/// Two value.
		/// </summary>
		public static string TwoValue
		{
			get
			{
				return "2";
			}
		}

		/// <summary>
		/// Three value.
		/// </summary>
		public static string ThreeValue
		{
			get
			{
				return "3";
			}
		}

		/// <summary>
		/// Four value.
		/// </summary>
		public static string FourValue
		{
			get
			{
				return "4";
			}
		}

		/// <summary>
		/// Five value.
		/// </summary>
		public static string FiveValue
		{
			get
			{
				return "5";
			}
		}

		/// <summary>
		/// Six value.
		/// </summary>
		public static string SixValue
		{
			get
			{
				return "6";
			}
		}

		/// <summary>
		/// Seven value.
		/// </summary>
		public static string SevenValue
		{
			get
			{
				return "7";
			}
		}

		/// <summary>
		/// Eight value.
		/// </summary>
		public static string EightValue
		{
			get
			{
				return "8";
			}
		}

		/// <summary>
		/// Nine value.
		/// </summary>
		public static string NineValue
		{
			get
			{
				return "9";
			}
		}

		/// <summary>
		/// Star value.
		/// </summary>
		public static string StarValue
		{
			get
			{
				return "*";
			}
		}

		/// <summary>
		/// Hash value.
		/// </summary>
		public static string HashValue
		{
			get
			{
				return "#";
			}
		}

		/// <summary>
		/// A value.
		/// </summary>
		public static string AValue
		{
			get
			{
				return "A";
			}
		}

		/// <summary>
		/// B value.
		/// </summary>
		public static string BValue
		{
			get
			{
				return "B";
			}
		}

		/// <summary>
		/// C value.
		/// </summary>
		public static string CValue
		{
			get
			{
				return "C";
			}
		}

		/// <summary>
		/// D value.
		/// </summary>
		public static string DValue
		{
			get
			{
				return "D";
			}
		}

		/// <summary>
		/// Pause duration.
		/// </summary>
		public static int PauseDuration
		{
			get
			{
				// two-seconds
				return 2000;
			}
		}

		/// <summary>
		/// Empty tone.
		/// </summary>
		public static Tone Empty
		{
			get
			{
				// Every property returns a new instance, so changing one tone's duration never
				// affects another.
				return new Tone(Tone.EmptyValue, 0);
			}
		}

		/// <summary>
		/// Pause tone.
		/// </summary>
		public static Tone Pause
		{
			get
			{
				// two-seconds
				return new Tone(Tone.PauseValue, Tone.PauseDuration);
			}
		}

		/// <summary>
		/// Zero tone.
		/// </summary>
		public static Tone Zero
		{
			get
			{
				return new Tone(Tone.ZeroValue);
			}
		}

		/// <summary>
		/// One tone.
		/// </summary>
		public static Tone One
		{
			get
			{
				return new Tone(Tone.OneValue);
			}
		}

		/// <summary>
		/// Two tone.
		/// </summary>
		public static Tone Two
		{
			get
			{
				return new Tone(Tone.TwoValue);
			}
		}

		/// <summary>
		/// Three tone.
		/// </summary>
		public static Tone Three
		{
			get
			{
				return new Tone(Tone.ThreeValue);
			}
		}

		/// <summary>
		/// Four tone.
		/// </summary>
		public static Tone Four
		{
			get
			{
				return new Tone(Tone.FourValue);
			}
		}

		/// <summary>
		/// Five tone.
		/// </summary>
		public static Tone Five
		{
			get
			{
				return new Tone(Tone.FiveValue);
			}
		}

		/// <summary>
		/// Six tone.
		/// </summary>
		public static Tone Six
		{
			get
			{
				return new Tone(Tone.SixValue);
			}
		}

		/// <summary>
		/// Seven tone.
		/// </summary>
		public static Tone Seven
		{
			get
			{
				return new Tone(Tone.SevenValue);
			}
		}

		/// <summary>
		/// Eight tone.
		/// </summary>
		public static Tone Eight
		{
			get
			{
				return new Tone(Tone.EightValue);
			}
		}

		/// <summary>
		/// Nine tone.
		/// </summary>
		public static Tone Nine
		{
			get
			{
				return new Tone(Tone.NineValue);
			}
		}

		/// <summary>
		/// Star tone.
		/// </summary>
		public static Tone Star
		{
			get
			{
				return new Tone(Tone.StarValue);
			}
		}

		/// <summary>
		/// Hash tone.
		/// </summary>
		public static Tone Hash
		{
			get
			{
				return new Tone(Tone.HashValue);
			}
		}

		/// <summary>
		/// A tone.
		/// </summary>
		public static Tone A
		{
			get
			{
				return new Tone(Tone.AValue);
			}
		}

		/// <summary>
		/// B tone.
		/// </summary>
		public static Tone B
		{
			get
			{
				return new Tone(Tone.BValue);
			}
		}

		/// <summary>
		/// C tone.
		/// </summary>
		public static Tone C
		{
			get
			{
				return new Tone(Tone.CValue);
			}
		}

		/// <summary>
		/// D tone.
		/// </summary>
		public static Tone D
		{
			get
			{
				return new Tone(Tone.DValue);
			}
		}

		/// <summary>
		/// Get tones from a tone string using a default duration of 100ms.
		/// </summary>
		public static Tone[] FromToneString(string toneString)
		{
			return Tone.FromToneString(toneString, 100, 100);
		}

		/// <summary>
		/// Get tones from a tone string using a default duration.
		/// </summary>
		public static Tone[] FromToneString(string toneString, int duration)
		{
			return Tone.FromToneString(toneString, duration, 100);
		}

		/// <summary>
		/// Get tones from a tone string.
		/// </summary>
		public static Tone[] FromToneString(string toneString, int duration, int interToneGap)
		{
			// limit to allowed range
			duration = MathAssistant.Max(40, MathAssistant.Min(2000, duration));

			// limit to allowed range
			interToneGap = MathAssistant.Max(40, interToneGap);

			// convert to array of tones
			System.Collections.Generic.List<Tone> tones = new System.Collections.Generic.List<Tone>();
			// Each character becomes one tone with an empty gap tone between them, so "12" gives
			// three tones; an empty string gives an empty array.
			for (int i = 0; i < toneString.Length; i++)
			{
				// separator
				if (i > 0)
				{
					tones.Add(new Tone(Tone.EmptyValue, interToneGap));
				}

				// tone
				if (toneString.Substring(i, 1) == Tone.PauseValue)
				{
					// A comma always lasts PauseDuration, not the requested duration.
					tones.Add(new Tone(toneString.Substring(i, 1), Tone.PauseDuration));
				}
				else
				{
					tones.Add(new Tone(toneString.Substring(i, 1), duration));
				}
			}

			return tones.ToArray();
		}

		/// <summary>
		/// Generate a tone string from tones.
		/// </summary>
		public static string ToToneString(Tone[] tones)
		{
			System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();
			foreach (var tone in tones)
			{
				// Empty gap tones add nothing, so this reverses FromToneString.
				stringBuilder.Append(tone.Value);
			}
			return stringBuilder.ToString();
		}

		private static string ValueFromEventCode(int eventCode)
		{
			switch (eventCode)
			{
				case 0: return Tone.ZeroValue;
				case 1: return Tone.OneValue;
				case 2: return Tone.TwoValue;
				case 3: return Tone.ThreeValue;
				case 4: return Tone.FourValue;
				case 5: return Tone.FiveValue;
				case 6: return Tone.SixValue;
				case 7: return Tone.SevenValue;
				case 8: return Tone.EightValue;
				case 9: return Tone.NineValue;
				case 10: return Tone.StarValue;
				case 11: return Tone.HashValue;
				case 12: return Tone.AValue;
				case 13: return Tone.BValue;
				case 14: return Tone.CValue;
				case 15: return Tone.DValue;
				case 99: return Tone.PauseValue;
			}
			// Unknown event codes, including -1, give the empty value.
			return Tone.EmptyValue;
		}

		private static int EventCodeFromValue(string eventString)
		{
			switch (eventString)
			{
				case "0": return 0;
				case "1": return 1;
				case "2": return 2;
				case "3": return 3;
				case "4": return 4;
				case "5": return 5;
				case "6": return 6;
				case "7": return 7;
				case "8": return 8;
				case "9": return 9;
				case "*": return 10;
				case "#": return 11;
				case "A": return 12;
				case "B": return 13;
				case "C": return 14;
				case "D": return 15;
				// sending pauses is not supported by telephone-event format
				case ",": return 99;
			}
			// Unknown characters map to -1, which the receiving side reads back as an empty tone.
			return -1;
		}
	}
}
