namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Holds a character value.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CharacterHolder
    {
		public char Value { get; set; }

		public CharacterHolder() {
		}

		public CharacterHolder(char value) {
			Value = value;
		}

    }
}
