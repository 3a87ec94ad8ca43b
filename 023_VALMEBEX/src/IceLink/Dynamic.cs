namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Dynamic supports storage of developer-defined values.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	[System.Serializable]
	public abstract class Dynamic : Serializable
	{
		private System.Collections.Generic.Dictionary<string, object> _DynamicProperties;
		/// <summary>
		/// The current set of dynamic properties.
		/// </summary>
		public System.Collections.Generic.Dictionary<string, object> DynamicProperties
		{
			get
			{
				lock (_DynamicPropertiesLock)
				{
					// Check whether null.
					if (_DynamicProperties == null)
					{
						return null;
					}

					// Copy.
					var copy = new System.Collections.Generic.Dictionary<string, object>();
					foreach (var key in _DynamicProperties.Keys)
					{
						copy[key] = _DynamicProperties[key];
					}

					// Return copy.
					return copy;
				}
			}
			internal set
			{
				lock (_DynamicPropertiesLock)
				{
					// Check whether to clear.
					if (value == null)
					{
						// Clear.
						_DynamicProperties = null;
						return;
					}

					// Copy.
					_DynamicProperties = new System.Collections.Generic.Dictionary<string, object>();
					foreach (var key in value.Keys)
					{
						_DynamicProperties[key] = value[key];
					}
				}
			}
		}
		/// <summary>
		/// Gets the dynamic value for the specified key.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <returns>The dynamic value. Returns null if the value does not exist.</returns>
		public object GetDynamicValue(string key)
		{
			object value = null;
			lock (_DynamicPropertiesLock)
			{
				TryInitDynamicProperties();
				// Lazily creates the dictionary on first access, even a read. A null key throws.
				if (_DynamicProperties.TryGetValue(key, out value))
				{
					return value;
				}
			}
			return null;
		}
		/// <summary>
		/// Sets the dynamic value for the specified key.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="value">The value.</param>
		public void SetDynamicValue(string key, object value)
		{
			lock (_DynamicPropertiesLock)
			{
				TryInitDynamicProperties();
				_DynamicProperties[key] = value;
			}
		}
		/// <summary>
		/// Unsets the dynamic value for the specified key.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <returns>Whether the value existed before being unset.</returns>
		public bool UnsetDynamicValue(string key)
		{
			lock (_DynamicPropertiesLock)
			{
				TryInitDynamicProperties();
				// Returns false when the key was not present.
				return _DynamicProperties.Remove(key);
			}
		}
		private bool TryInitDynamicProperties()
		{
			if (_DynamicProperties == null)
			{
				_DynamicProperties = new System.Collections.Generic.Dictionary<string, object>();
				return true;
			}
			return false;
		}
		private object _DynamicPropertiesLock = new object();
		protected Dynamic()
		{
		}
	}
}
