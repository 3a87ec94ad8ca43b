/*
 * Static parsing helpers that turn strings into numbers, booleans and Guids. Each parse method
 * rejects null or empty input with a plain Exception before handing the string to the framework
 * parser. Each try method returns false with a zero or default result for such input instead.
 * Numeric parsing uses NumberStyles.Any with the invariant culture, so results do not depend on
 * the machine's regional settings.
 */
using System;
using System.Linq;
using System.Globalization;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
  [ComVisible(true)]
  public class ParseAssistant
  {
    public static byte ParseByteValue( string s )
    {
      // The empty check runs first, so null or "" yields this message instead of the framework's
      // ArgumentNullException or FormatException.
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      // NumberStyles.Any allows surrounding whitespace, a sign, parentheses for negatives,
      // thousands separators, a decimal point and an exponent. With the invariant culture,
      // "1,234.5" reads as 1234.5 and " -42 " as -42. Values outside 0–255 throw
      // OverflowException.
      return byte.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static short ParseShortValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      return short.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static int ParseIntegerValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      return int.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static long ParseLongValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      return long.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static float ParseFloatValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      // The invariant culture fixes '.' as the decimal separator, so "3,5" is read with ',' as a
      // thousands separator rather than as three and a half.
      return float.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static double ParseDoubleValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      return double.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static decimal ParseDecimalValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      return decimal.Parse( s, NumberStyles.Any, CultureInfo.InvariantCulture );
    }

    public static bool ParseBooleanValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      // Booleans ignore culture: only "true" or "false", in any letter case and with surrounding
      // whitespace, are accepted; "1" and "yes" throw FormatException.
      return bool.Parse( s );
    }

    public static Guid ParseGuidValue( string s )
    {
      if( string.IsNullOrEmpty( s ) ) throw new Exception( "String is empty." );
      // The Guid constructor accepts the standard formats, with or without hyphens and braces, and
      // throws FormatException on anything else.
      return new Guid( s );
    }

    #region TryParse
    public static bool TryParseByteValue( string s, out byte byteResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        byteResult = 0;
        return false;
      }

      // This uses the same styles and culture as ParseByteValue, so both accept the same strings,
      // but failure gives false instead of an exception.
      return byte.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out byteResult );
    }

    public static bool TryParseShortValue( string s, out short shortResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        shortResult = 0;
        return false;
      }

      return short.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out shortResult );
    }

    public static bool TryParseIntegerValue( string s, out int intResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        intResult = 0;
        return false;
      }

      return int.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out intResult );
    }

    public static bool TryParseLongValue( string s, out long longResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        longResult = 0;
        return false;
      }

      return long.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out longResult );
    }

    public static bool TryParseFloatValue( string s, out float floatResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        floatResult = 0;
        return false;
      }

      return float.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out floatResult );
    }

    public static bool TryParseDoubleValue( string s, out double doubleResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        doubleResult = 0D;
        return false;
      }

      return double.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out doubleResult );
    }

    public static bool TryParseDecimalValue( string s, out decimal decimalResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        decimalResult = 0M;
        return false;
      }

      return decimal.TryParse( s, NumberStyles.Any, CultureInfo.InvariantCulture, out decimalResult );
    }

    public static bool TryParseBooleanValue( string s, out bool boolResult )
    {
      if( string.IsNullOrEmpty( s ) )
      {
        boolResult = false;
        return false;
      }

      // The rules are the same as in ParseBooleanValue, without the exception.
      return bool.TryParse( s, out boolResult );
    }

    public static bool TryParseGuidValue( string s, out Guid guidResult )
    {
      if( !string.IsNullOrEmpty( s ) )
      {
        // Any exception from the Guid constructor is swallowed, so bad input of any kind only
        // makes the method return false.
        try
        {
          guidResult = new Guid( s );
          return true;
        }
        catch( Exception ) { }
      }

      // Null, empty and unparsable input all end here with default(Guid) and false.
      guidResult = default(Guid);
      return false;
    }
    #endregion
  }
}
