/*
 * Parses, verifies and checks a signed license key, keeping the result in static fields shared by
 * every caller. SetKey stores the raw key and calls ParseKey. ParseKey splits the key at a single
 * dot into a prefixed Base64 JSON body and a Base64 signature, checks the signature against a
 * built-in RSA public key and builds a License from the JSON. CheckKey then tests that license
 * against the build date and product code and throws on failure. Because ICELINK is defined here,
 * the call from SetKey to the [Conditional("ICELINK")] CheckKey method stays in the compiled code.
 */
#define ICELINK

using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a license for working with IceLink.
    /// </summary>
    [ComVisible(true)]
    public class License
    {
        //
        // Static
        //

        private static ILog _log;

        /// <summary>
        /// ParseKey verifies every key signature against this key, which the static constructor
        /// loads once.
        /// </summary>
        private static RsaKey _PublicKey;

        /// <summary>
        /// Holds the result of ParseKey for the last key passed to SetKey, which can be null.
        /// CheckKey sets it to a blank License when the build date has zero parts.
        /// </summary>
        private static License _License;

        /// <summary>
        /// The raw key is kept so CheckKey can tell a key that was never set apart from one that
        /// ParseKey rejected.
        /// </summary>
        private static string _LicenseKey;

        /// <summary>
        /// CheckKey sets this in its finally block, whether the check passes or throws. After that,
        /// the log calls guarded by it in Check and CheckKey are skipped, but messages are still
        /// built and exceptions still thrown. It is volatile so other threads see the change.
        /// </summary>
        private static volatile bool _LicenseLogged = false;

        /// <summary>
        /// Check compares each license's ProductCode against this value.
        /// </summary>
        private const string ExpectedProductCode = "IceLink";

        /// <summary>
        /// ParseKey uses only the length of this prefix: it removes that many leading characters
        /// from the body without comparing them to it.
        /// </summary>
        private const string Prefix = "fm";

        static License()
        {
            _log = Log.GetLogger(typeof(License));

            // The embedded key bytes are parsed a single time, here, and stay in _PublicKey.
            _PublicKey = RsaKey.ParseBytes(Base64.Decode("MIGJAoGBALf/wUlxLUmBEMqd4QHTc+/CP5P3t/BKD+mBNGkRv6CDNreyMuPPGzh3ijr6j//ikY2YzWDCaVuO5SRnZo4+6DwoLQI7nC/m7hcetvYSJhf4mjCeoH8JG1ks1YQeWSbsLp7KjYr5Dan93LIvk6lcjqzv8xO+8msJZ4X9kzW8tO8ZAgMBAAE="));

            // This log call needs _log to be assigned first.
            _log.Info(String.Format("{0} build version is {1} ({2}-{3}-{4}).", ExpectedProductCode, Build.Version, Build.Year, Build.Month, Build.Day));
        }

        /// <summary>
        /// Gets the current license or null if the license hasn't been set yet.
        /// </summary>
        public static License Current
        {
            get { return _License; }
        }

        /// <summary>
        /// Sets the license key and checks it.
        /// </summary>
        /// <param name="key">The license key.</param>
        public static void SetKey(string key)
        {
            // The raw key is stored before parsing so that CheckKey can report "not set" rather
            // than "invalid" when the key is null or empty.
            _LicenseKey = key;
            // ParseKey signals every format or signature failure by returning null, and that null
            // replaces any earlier license. The failure only becomes an exception in CheckKey.
            _License = ParseKey(key);
            CheckKey();
        }

        /// <summary>
        /// Explicitly checks the license, throwing an exception if the license is invalid.
        /// </summary>
        [Conditional("ICELINK")]
        public static void CheckKey()
        {
            try
            {
                // If any build date part is zero, no validation runs. Only a blank License is
                // created, so that Current is not null afterwards.
                if (Build.Year != 0 && Build.Month != 0 && Build.Day != 0)
                {
                    if (_License == null)
                    {
                        if (String.IsNullOrEmpty(_LicenseKey))
                        {
                            var message = String.Format("License key not set.");
                            _log.Error(message);

                            throw new Exception(message);
                        }

                        // A non-empty key reached this point, so ParseKey must have rejected it.
                        var message2 = "Invalid license key.";

                        if (!_LicenseLogged)
                        {
                            _log.Error(message2);
                        }

                        throw new Exception(message2);
                    }

                    string message3;
                    // Check decides the outcome from the product code and the dates, and returns
                    // the reason in message3.
                    if (!_License.Check(out message3))
                    {
                        _log.Error(message3);

                        throw new Exception(message3);
                    }
                }
                else if (_License == null)
                {
                    _License = new License();
                }
            }
            finally
            {
                // Running this in finally means a first check that throws still turns off the
                // guarded logging for every later check.
                _LicenseLogged = true;
            }
        }

        //
        // Instance
        //

        /// <summary>
        /// Gets the license id.
        /// </summary>
        public string Id { get; private set; }

        /// <summary>
        /// Gets the account id.
        /// </summary>
        public string AccountId { get; private set; }

        /// <summary>
        /// Gets the product code.
        /// </summary>
        public string ProductCode { get; private set; }

        /// <summary>
        /// Gets the datetime from which this license is valid.
        /// </summary>
        public DateTime ValidFrom { get; private set; }

        /// <summary>
        /// Gets the datetime to which this license is valid.
        /// </summary>
        public DateTime ValidTo { get; private set; }

        /// <summary>
        /// ParseKey sets this only after the signature is verified. ToJson does not write it.
        /// </summary>
        private byte[] Signature 
        { 
            get; 
            set; 
        }

        /// <summary>
        /// Gets a value indicating whether this licence is a trial license.
        /// </summary>
        public bool IsTrial
        {
            get; private set;
        }

        /// <summary>
        /// Gets a value indicating whether or not the license is valid.
        /// </summary>
        public bool IsValid 
        { 
            // A trial license is valid while UtcNow lies within ValidFrom to ValidTo, inclusive at
            // both ends. For other licenses only the build date is compared with ValidTo, and
            // ValidFrom is ignored. For example, with ValidTo at tick 100, a build date at tick
            // 100 is valid and one at tick 101 is not.
            get
            {
                long validFrom = ValidFrom.Ticks;
                long validTo = ValidTo.Ticks;

                if (IsTrial)
                {
                    var now = DateTime.UtcNow.Ticks;
                    if (now >= validFrom && now <= validTo)
                    {
                        return true;
                    }

                    return false;
                }
                else 
                {
                    if (Build.Date.Ticks <= validTo)
                    {
                        return true;
                    }

                    return false;
                }
            }
        }

        /// <summary>
        /// FromJson and CheckKey's blank-license path use this constructor. Its properties keep
        /// their defaults: null strings, false and DateTime.MinValue.
        /// </summary>
        private License()
        {

        }

        private License(string id, string accountId, string productCode, bool isTrial, DateTime validFrom, DateTime validTo)
            : this()
        {
            Id = id;
            AccountId = accountId;
            ProductCode = productCode;
            IsTrial = isTrial;
            ValidFrom = validFrom;
            ValidTo = validTo;
        }

        /// <summary>
        /// The short keys id, aid and pc are written only when their value is not null. The keys
        /// it, vf and vt are always written, with dates as tick counts, and they match the keys
        /// FromJson reads.
        /// </summary>
        private string ToJson()
        {
            return JsonSerializer.SerializeObject(this, (license, jsonObj) =>
            {
                if (this.Id != null)
                {
                    jsonObj["id"] = JsonSerializer.SerializeString(Id);
                }

                if (this.AccountId != null)
                {
                    jsonObj["aid"] = JsonSerializer.SerializeString(AccountId);
                }

                if (this.ProductCode != null)
                {
                    jsonObj["pc"] = JsonSerializer.SerializeString(ProductCode);
                }

                jsonObj["it"] = JsonSerializer.SerializeBoolean(IsTrial);
                jsonObj["vf"] = JsonSerializer.SerializeLong(ValidFrom.Ticks);
                jsonObj["vt"] = JsonSerializer.SerializeLong(ValidTo.Ticks);
            });
        }

        /// <summary>
        /// Fills an empty License key by key. Unknown keys are ignored, and a missing or null
        /// boolean or long leaves its default. A missing vt therefore leaves ValidTo at
        /// DateTime.MinValue. A tick count outside DateTime's range makes the DateTime constructor
        /// throw.
        /// </summary>
        private static License FromJson(string json)
        {
            return JsonSerializer.DeserializeObject(
                json,
                () =>
                {
                    return new License();
                },
                (license, key, valueJson) =>
                {
                    if (key != null)
                    {
                        switch (key)
                        {
                            case "id":
                                license.Id = JsonSerializer.DeserializeString(valueJson);
                                return;
                            case "aid":
                                license.AccountId = JsonSerializer.DeserializeString(valueJson);
                                return;
                            case "pc":
                                license.ProductCode = JsonSerializer.DeserializeString(valueJson);
                                return;
                            case "it":
                                var jsonIsTrial = JsonSerializer.DeserializeBoolean(valueJson);
                                if (!jsonIsTrial.HasValue) return;
                                license.IsTrial = jsonIsTrial.Value;
                                return;
                            case "vf":
                                var jsonValidFrom = JsonSerializer.DeserializeLong(valueJson);
                                if (!jsonValidFrom.HasValue) return;
                                license.ValidFrom = new DateTime(jsonValidFrom.Value);
                                return;
                            case "vt":
                                var jsonValidTo = JsonSerializer.DeserializeLong(valueJson);
                                if (!jsonValidTo.HasValue) return;
                                license.ValidTo = new DateTime(jsonValidTo.Value);
                                return;
                        }
                    }
                });
        }

        //
        // Signing
        //

        /// <summary>
        /// Parses the specified license key.
        /// </summary>
        /// <param name="key">The license key.</param>
        /// <returns>A valid license object or null if the license is invalid.</returns>
        public static License ParseKey(string key)
        {
            // Every format, decoding or signature problem ends in a null return.
            if (String.IsNullOrEmpty(key))
            {
                return null;
            }

            // All whitespace is removed so that a key copied across several lines still parses.
            key = key.Trim();
            key = key.Replace(" ", String.Empty);
            key = key.Replace("\t", String.Empty);
            key = key.Replace("\r", String.Empty);
            key = key.Replace("\n", String.Empty);
            // The key must contain exactly one dot: "a.b" gives two parts, while "a.b.c" gives
            // three and returns null.
            var keyParts = key.Split('.');
            if (keyParts.Length != 2)
            {
                return null;
            }

            var licenseJson = keyParts[0];
            // The first Prefix.Length (2) characters are dropped without checking them. A body of
            // exactly 2 characters becomes empty and is rejected at the next check.
            if (licenseJson.Length >= Prefix.Length)
            {
                licenseJson = licenseJson.Substring(Prefix.Length);
            }
            else
            {
                return null;
            }

            if (String.IsNullOrEmpty(licenseJson))
            {
                return null;
            }

            byte[] licenseBytes = null;
            if (!Base64.TryDecode(licenseJson, out licenseBytes))
            {
                return null;
            }

            var innerLicenseJson = Utf8.Decode(licenseBytes);
            if (innerLicenseJson == null)
            {
                return null;
            }

            // The JSON is parsed before the signature is checked, but the license is returned only
            // if the check below passes.
            var license = License.FromJson(innerLicenseJson);
            if (license == null)
            {
                return null;
            }

            var signature = keyParts[1];
            if (String.IsNullOrEmpty(signature))
            {
                return null;
            }

            byte[] signatureBytes = null;
            if (!Base64.TryDecode(signature, out signatureBytes))
            {
                return null;
            }

            // The signature covers the UTF-8 bytes of the Base64 body text after the prefix is
            // removed, not the decoded JSON. Any change to that text, even one that decodes to the
            // same JSON, fails verification.
            if (!RsaCrypto.VerifySha256(Utf8.Encode(licenseJson), signatureBytes, _PublicKey))
            {
                return null;
            }

            license.Signature = signatureBytes;

            return license;
        }

        /// <summary>
        /// Checks the license.
        /// </summary>
        /// <param name="message">When false is returned, gets a message stating why the license is invalid.</param>
        /// <returns>A value indicating if the license is valid (true) or not (false).</returns>
        public bool Check(out string message)
        {
            // When ProductCode matches, the result is decided by IsValid, with separate messages
            // for trial and non-trial licenses. When it does not match, every branch below returns
            // false and names both product codes. message is null only when the result is true.
            if (ProductCode == ExpectedProductCode)
            {
                if (IsTrial)
                {
                    if (IsValid)
                    {
                        if (!_LicenseLogged)
                        {
                            _log.Info(String.Format("Valid {0} trial license key detected.", ProductCode));
                        }

                        message = null;
                        return true;
                    }

                    message = String.Format("Expired {0} trial license key detected. Contact sales@vendor.example for more information. (License is valid from {1} to {2}.)", ProductCode, GetYearMonthDay(ValidFrom), GetYearMonthDay(ValidTo));
                    if (!_LicenseLogged)
                    {
                        _log.Error(message);
                    }

                    return false;
                }

                if (IsValid)
                {
                    if (!_LicenseLogged)
                    {
                        _log.Info(String.Format("Valid {0} license key detected.", ProductCode));
                    }

                    message = null;
                    return true;
                }

                // The failure message shows ValidTo next to the build date, the two values IsValid
                // compared for a non-trial license.
                message = String.Format("{0} license key is invalid for this build. Visit www.vendor.example to generate an updated license key. (License is valid to {1} and build date is {2}.)", ProductCode, GetYearMonthDay(ValidTo), GetYearMonthDay(Build.Date));
                if (!_LicenseLogged)
                {
                    _log.Error(message);
                }

                return false;
            }

            #region Unexpected

            if (IsTrial)
            {
                if (IsValid)
                {
                    message = String.Format("Valid {0} trial license key detected, but expected a license key for {1}.", ProductCode, ExpectedProductCode);
                    if (!_LicenseLogged)
                    {
                        _log.Error(message);
                    }

                    return false;
                }

                message = String.Format("Expired {0} trial license key detected, and expected a license key for {1}. Contact sales@vendor.example for more information.", ProductCode, ExpectedProductCode);
                if (!_LicenseLogged)
                {
                    _log.Error(message);
                }

                return false;
            }

            if (IsValid)
            {
                message = String.Format("Valid {0} license key detected, but expected a license key for {1}.", ProductCode, ExpectedProductCode);
                if (!_LicenseLogged)
                {
                    _log.Error(message);
                }

                return false;
            }

            message = String.Format("{0} license key is invalid for this build, and expected a license key for {1}. Visit www.vendor.example to generate an updated license key.", ProductCode, ExpectedProductCode);
            if (!_LicenseLogged)
            {
                _log.Error(message);
            }

            return false;

            #endregion
        }

        /// <summary>
        /// Pads each part with leading zeros to a fixed width and joins them with hyphens. For
        /// example, year 5, month 3 and day 7 become "0005-03-07".
        /// </summary>
        private static string GetYearMonthDay(DateTime timestamp)
        {
            var yearString = timestamp.Year.ToString();
            var monthString = timestamp.Month.ToString();
            var dayString = timestamp.Day.ToString();

            while (yearString.Length < 4) yearString = "0" + yearString;
            while (monthString.Length < 2) monthString = "0" + monthString;
            while (dayString.Length < 2) dayString = "0" + dayString;

            return String.Format("{0}-{1}-{2}", yearString, monthString, dayString);
        }
    }
}
