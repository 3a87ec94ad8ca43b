/*
 * Holds an error as a code plus an optional exception, and turns it into a readable sentence or
 * into JSON and back. Code is the only stored code: ErrorCode and CodeValue both read and write
 * through it. Message reads and writes through Exception. ToJson writes "code" as an integer and
 * writes "message" only when one exists. FromJson fills a fresh Error from those two keys and
 * ignores any other key.
 */
namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents an error.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Error
	{
		/// <summary>
		/// The error code.
		/// </summary>
		[System.Obsolete]
		public ErrorCode ErrorCode
		{
			get
			{
				return Code;
			}
			set
			{
				Code = value;
			}
		}
		public ErrorCode Code
		{
			get;
			set;
		}
		public int CodeValue
		{
			get
			{
				return (int)Code;
			}
			set
			{
				Code = (ErrorCode)value;
			}
		}
		public System.Exception Exception
		{
			get;
			set;
		}
		public string Message
		{
			get
			{
				return Exception == null ? null : Exception.Message;
			}
			set
			{
				// A null message clears Exception. Any other message replaces the current
				// exception with a plain one, dropping its original type and stack trace.
				Exception = (value == null) ? null : new System.Exception(value);
			}
		}
		public virtual string GetDescription()
		{
			// String.
			var description = Code.ToString();

			// Message.
			var message = Message;
			if (message != null)
			{
				description = description + " " + message;
			}

			// Fix end.
			description = description.TrimEnd(null);
			if (!description.EndsWith("."))
			{
				description += ".";
			}

			return description;
		}
		public Error()
		{
		}
		public Error(ErrorCode code)
		{
			Code = code;
		}
		public Error(ErrorCode code, System.Exception exception)
		{
			Code = code;
			Exception = exception;
		}
		public Error(ErrorCode code, string message)
		{
			Code = code;
			Message = message;
		}
		public override string ToString()
		{
			return GetDescription();
		}
		public string ToJson()
		{
			return ToJson(this);
		}
		public static string ToJson(Error error)
		{
			return JsonSerializer.SerializeObject(error, (obj, jsonObject) =>
			{
				jsonObject["code"] = JsonSerializer.SerializeInteger(obj.CodeValue);
				if (error.Message != null)
				{
					jsonObject["message"] = JsonSerializer.SerializeString(obj.Message);
				}
			});
		}
		public static Error FromJson(string errorJson)
		{
			return JsonSerializer.DeserializeObject(errorJson, () =>
			{
				return new Error();
			}, (error, name, valueJson) =>
			{
				if (name != null)
				{
					switch (name)
					{
						case "code":
							// DeserializeInteger returns a nullable, so .Value throws if the
							// "code" value is not an integer.
							error.CodeValue = JsonSerializer.DeserializeInteger(valueJson).Value;
							break;

						case "message":
							error.Message = JsonSerializer.DeserializeString(valueJson);
							break;

					}
				}
			});
		}
	}
}
