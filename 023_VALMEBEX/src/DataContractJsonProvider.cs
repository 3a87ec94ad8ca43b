/*
 * Converts objects to and from JSON text with DataContractJsonSerializer, using UTF-8 to move
 * between the serializer's byte stream and the string callers see.
 */
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Json;
using System.IO;

namespace VALMEBEX
{
  [ComVisible(true)]
  public class DataContractJsonProvider : JsonProvider
  {
    public override string Serialize<T>( T value )
    {
      // A null value becomes the JSON literal null, with no serializer created.
      if( value == null ) return "null";

      using( var stream = new MemoryStream() )
      {
        // The serializer is built from the runtime type rather than T, so a derived object passed
        // as its base type keeps its own members.
        var serializer = new DataContractJsonSerializer( value.GetType() );
        serializer.WriteObject( stream, value );

        byte[] content = stream.ToArray();
        return Encoding.UTF8.GetString( content, 0, content.Length );
      }
    }

    public override T Deserialize<T>( string valueJson )
    {
      using( var stream = new MemoryStream( Encoding.UTF8.GetBytes( valueJson ) ) )
      {
        var serializer = new DataContractJsonSerializer( typeof( T ) );
        return (T)serializer.ReadObject( stream );
      }
    }
  }
}
