/*
 * Abstract pair for turning a value into JSON text and reading it back; subclasses implement both.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
    [ComVisible(true)]
    public abstract class JsonProvider
    {
        public abstract string Serialize<T>(T value);
        public abstract T Deserialize<T>(string valueJson);
    }
}
