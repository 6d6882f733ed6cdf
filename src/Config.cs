/*
 * Central static configuration for the program: it reads settings from the registry, the
 * application's client settings section and a database option table, and turns them into SQL
 * Server connection strings, ready-made SqlCommand objects and typed values. Fixed texts such as
 * registry paths, SQL statements and defaults all come from GetText by numeric id, so the static
 * constructor's two initialization calls run before any lookup. Registry reads try a per-user path
 * first and fall back to an application path, and writes keep the user layer only where it differs
 * from the base. Stored credentials are TripleDES-encrypted Base64 strings keyed from a passphrase
 * kept in scrambled form.
 */
using DevExpress.Xpo;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.Devices;
using Microsoft.Win32;
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace MPLicense
{
    public partial class Config
    {
        /// <summary>
        /// Kept in scrambled form. EncryptString, DecryptString and getK(10) pass it through
        /// UnscrambleString on each use, so no field holds the readable passphrase.
        /// </summary>
        static readonly string scrambledPassphrase;
        /// <summary>
        /// The nine key fields are loaded once in the static constructor and are read only through
        /// getK, which maps the numbers 1 to 9 onto them.
        /// </summary>
        static readonly string key8;
        static readonly string key6;
        static readonly string key1;
        static readonly string key7;
        static readonly string key9;
        static readonly string key2;
        static readonly string key3;
        static readonly string key4;
        static readonly string key5;
        /// <summary>
        /// Loaded once by the static constructor like the key fields, but public and read directly
        /// rather than through getK.
        /// </summary>
        public static readonly string EFTPOS_IDENTIFIER_GUID;
        /// <summary>
        /// Runs once, before any static member is used. The two initialization calls come first so
        /// they have run before the first GetText call; the assignments after them do not depend on
        /// each other. registryBaseUser is reset to empty so that RegistryBase_User resolves itself
        /// lazily on its first read.
        /// </summary>
        static Config()
        {
            InitializeRuntime();
            InitializeModule();
            scrambledPassphrase = GetText(0);
            key8 = GetText(20);
            key6 = GetText(50);
            key1 = GetText(98);
            key7 = GetText(446);
            key9 = GetText(492);
            key2 = GetText(528);
            key3 = GetText(876);
            key4 = GetText(1224);
            key5 = GetText(1572);
            EFTPOS_IDENTIFIER_GUID = GetText(1920);
            registryBaseUser = string.Empty;
        }

        /// <summary>
        /// Instance construction repeats InitializeModule before the call below; the rest of the
        /// class is static and does not depend on an instance.
        /// </summary>
        public Config()
        {
            InitializeModule();
            AENHFKOMDOELCJJKFJCDPBLMPIFDPLMEIOHL(this);
        }

        /// <summary>
        /// Delegates to EncryptString. Pass the same useHashing value to Decrypt, or the derived
        /// key will differ and decryption will fail.
        /// </summary>
        public static string Encrypt(string toEncrypt, bool useHashing)
        {
            return EncryptString(toEncrypt, useHashing);
        }

        /// <summary>
        /// Encrypts UTF-8 text with TripleDES in ECB mode with PKCS7 padding and returns Base64.
        /// With useHashing the key is the 16-byte MD5 hash of the passphrase, a two-key TripleDES
        /// key. Without it the passphrase's raw UTF-8 bytes are the key and must be 16 or 24 bytes
        /// long, or setting Key throws CryptographicException. Example: a 5-byte input pads to one
        /// 8-byte block and gives 12 Base64 characters; an 8-byte input gets a full extra padding
        /// block, so 16 bytes and 24 characters. A null input throws from GetBytes.
        /// </summary>
        static string EncryptString(string toEncrypt, bool useHashing)
        {
            byte[] keyArray;
            string passphrase = UnscrambleString(scrambledPassphrase);
            byte[] toEncryptArray = Encoding.UTF8.GetBytes(toEncrypt);
            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(passphrase));
                hashmd5.Clear();
            }
            else
            {
                keyArray = Encoding.UTF8.GetBytes(passphrase);
            }
            using (TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider())
            {
                tdes.Key = keyArray;
                tdes.Mode = CipherMode.ECB;
                tdes.Padding = PaddingMode.PKCS7;
                // TransformFinalBlock processes the whole input in one call and adds the PKCS7
                // padding itself.
                byte[] resultArray = tdes.CreateEncryptor().TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
                tdes.Clear();
                return Convert.ToBase64String(resultArray, 0, resultArray.Length);
            }
        }

        /// <summary>
        /// Reverses Encrypt when given the same useHashing flag. Nothing is caught here: text that
        /// is not valid Base64 throws FormatException, and a wrong key or damaged ciphertext
        /// normally throws CryptographicException when the padding check fails. The credential
        /// getters below catch these and fall back to a default. The password getter near getK lets
        /// them reach its caller.
        /// </summary>
        public static string Decrypt(string cipherString, bool useHashing)
        {
            return DecryptString(cipherString, useHashing);
        }

        static string DecryptString(string cipherString, bool useHashing)
        {
            byte[] keyArray;
            string passphrase = UnscrambleString(scrambledPassphrase);
            byte[] toDecryptArray = Convert.FromBase64String(cipherString);
            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(passphrase));
                hashmd5.Clear();
            }
            else
            {
                keyArray = Encoding.UTF8.GetBytes(passphrase);
            }
            using (TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider())
            {
                tdes.Key = keyArray;
                tdes.Mode = CipherMode.ECB;
                tdes.Padding = PaddingMode.PKCS7;
                // The decryptor checks and strips the PKCS7 padding, so the bytes decoded as UTF-8
                // have the original plaintext length.
                byte[] resultArray = tdes.CreateDecryptor().TransformFinalBlock(toDecryptArray, 0, toDecryptArray.Length);
                tdes.Clear();
                return Encoding.UTF8.GetString(resultArray);
            }
        }

        /// <summary>
        /// These five getters return a GetText value directly on each call, with no registry or
        /// database override and no caching.
        /// </summary>
        public static string getGoogleClientID() {
            return GetText(1996);
        }

        public static string getGoogleClientSecret() {
            return GetText(2144);
        }

        public static string getGoogleRedirectURI() {
            return GetText(2196);
        }

        public static string getXeroCertificatePassword() {
            return GetText(2250);
        }

        public static string getMessageMediaPassword() {
            return GetText(2270);
        }

        /// <summary>
        /// OS and US are public wrappers over ScrambleString and UnscrambleString. The two are
        /// exact inverses, so US(OS(s)) returns s for both even and odd lengths.
        /// </summary>
        public static string OS(string sInput)
        {
            return ScrambleString(sInput);
        }

        public static string US(string sInput)
        {
            return UnscrambleString(sInput);
        }

        /// <summary>
        /// Reorders the characters without changing any of them. It first takes every second
        /// character walking backwards from the last, then every second character walking backwards
        /// from the one before the last. Strings.Mid is 1-based. Example: "abcdef" gives f,d,b then
        /// e,c,a, so "fdbeca"; "abcde" gives "ecadb". An empty input returns an empty string, and a
        /// null input throws on Length.
        /// </summary>
        static string ScrambleString(string input) {
            string result = "";
            int length = input.Length;
            for (int position = length; position >= 1; position -= 2)
            {
                result += Strings.Mid(input, position, 1);
            }
            for (int position = length - 1; position >= 1; position -= 2)
            {
                result += Strings.Mid(input, position, 1);
            }
            return result;
        }

        /// <summary>
        /// Points both registry base properties at the variant named by BaseValue, then reports
        /// whether the matching key exists under HKEY_LOCAL_MACHINE; OpenSubKey returns null for a
        /// missing key. The properties are assigned before the check, so after a false return for a
        /// missing key they still hold the new paths. Any exception also yields false.
        /// </summary>
        public static bool RegistryBase(string BaseValue)
        {
            bool exists;
            try
            {
                RegistryBase_App = string.Format(GetText(2298), BaseValue);
                RegistryBase_User = string.Format(GetText(2386), BaseValue);
                using (RegistryKey key = MyComputer.Registry.LocalMachine.OpenSubKey(string.Format(GetText(2472), BaseValue)))
                    exists = key != null;
            }
            catch (Exception)
            {
                exists = false;
            }
            return exists;
        }

        /// <summary>
        /// Inverse of ScrambleString. It splits the input at half = length / 2 and walks positions
        /// from half + odd down to 1, taking the character at position from the first part and the
        /// one at position + half from the second. For even lengths the second-part character comes
        /// first. For odd lengths it comes after, and is skipped at position 1 because the first
        /// part is one character longer. Example: "fdbeca" (half 3) yields a,b then c,d then e,f,
        /// giving "abcdef"; "ecadb" (half 2, odd 1) yields a,b then c,d then e, giving "abcde".
        /// </summary>
        static string UnscrambleString(string input) {
            string result = "";
            int length = input.Length;
            int odd = length % 2;
            int half = length / 2;
            for (int position = half + odd; position >= 1; position--)
            {
                if (odd == 0)
                    result += Strings.Mid(input, position + half, 1);
                result += Strings.Mid(input, position, 1);
                if (odd == 1 && position != 1)
                    result += Strings.Mid(input, position + half, 1);
            }
            return result;
        }

        /// <summary>
        /// Builds the DevExpress XPO connection string from the same local server, database and
        /// credentials as GetLocalConnectionString, re-reading the registry on each call. Note the
        /// argument order here is server, user, password, database.
        /// </summary>
        public static string GetXPOConn() {
            return DevExpress.Xpo.DB.MSSqlConnectionProvider.GetConnectionString(getLocalSQLServer(), getLocalDBUsername(), getLocalDBPassword(), getLocalDBName());
        }

        /// <summary>
        /// Uses its own format, with a fifth placeholder for the connect timeout, unlike the
        /// parameterless overload, which shares its format with the local connection strings.
        /// </summary>
        static string GetNetworkConnectionString(int connectTimeout) {
            return string.Format(GetText(2522), getNetworkSQLServer(), getNetworkDBName(), getNetworkDBUsername(), getNetworkDBPassword(), connectTimeout);
        }

        /// <summary>
        /// Both the plain and the report connection strings resolve to the local database. In this
        /// class the network database is reached only through the getNetworkDBCommand overloads.
        /// </summary>
        static string GetDBConnectionString() {
            return GetLocalConnectionString();
        }

        static string GetDBReportConnectionString() {
            return GetLocalReportConnectionString();
        }

        /// <summary>
        /// Returns a command whose connection is created but not opened. The caller opens it and
        /// must close or dispose the connection itself, because disposing the SqlCommand does not
        /// dispose its connection.
        /// </summary>
        public static SqlCommand getAdminCommandForLocalSQLServer() {
            SqlCommand command = new SqlCommand();
            SqlConnection connection = new SqlConnection();
            connection.ConnectionString = GetAdminConnectionString();
            command.Connection = connection;
            return command;
        }

        /// <summary>
        /// Reads the encrypted network password through the registry layers and decrypts it with
        /// the hashed key. A missing or empty value, or any failure while reading or decrypting,
        /// returns the default text that getLocalDBPassword and the admin connection string also
        /// use.
        /// </summary>
        static string getNetworkDBPassword()
        {
            string password;
            try
            {
                password = GetRegistryValue(GetText(2742));
                if (!string.IsNullOrEmpty(password))
                    password = Decrypt(password, true);
                else
                    password = GetText(2780);
            }
            catch (Exception)
            {
                password = GetText(2780);
            }
            return password;
        }

        /// <summary>
        /// Same pattern as getNetworkDBPassword under a different registry value name, with the
        /// same default.
        /// </summary>
        public static string getLocalDBPassword()
        {
            string password;
            try
            {
                password = GetRegistryValue(GetText(2800));
                if (!string.IsNullOrEmpty(password))
                    password = Decrypt(password, true);
                else
                    password = GetText(2780);
            }
            catch (Exception)
            {
                password = GetText(2780);
            }
            return password;
        }

        /// <summary>
        /// The network user name is stored encrypted and decrypted here, unlike getLocalDBUsername,
        /// which uses the stored text as it is. Both return the same default user name.
        /// </summary>
        public static string getNetworkDBUsername()
        {
            string userName;
            try
            {
                userName = GetRegistryValue(GetText(2834));
                if (!string.IsNullOrEmpty(userName))
                    userName = Decrypt(userName, true);
                else
                    userName = GetText(2872);
            }
            catch (Exception)
            {
                userName = GetText(2872);
            }
            return userName;
        }

        /// <summary>
        /// Backing field for RegistryBase_User; null or empty means unresolved. The getter then
        /// reads a client settings element and, if that is empty too, a fixed default, and caches
        /// the result. Setting the property to empty therefore makes the next read resolve it
        /// again.
        /// </summary>
        static string registryBaseUser;
        public static string RegistryBase_User
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                if (string.IsNullOrEmpty(registryBaseUser))
                {
                    registryBaseUser = getUserConfigElementValue(GetText(2902));
                    if (string.IsNullOrEmpty(registryBaseUser))
                        registryBaseUser = GetText(2940);
                }
                return registryBaseUser;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set {
                registryBaseUser = value;
            }
        }
        static string registryBaseApp;
        /// <summary>
        /// Mirrors RegistryBase_User for the application-level path, which GetRegistryValue falls
        /// back to and SetRegistryValue writes first.
        /// </summary>
        public static string RegistryBase_App
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                if (string.IsNullOrEmpty(registryBaseApp))
                {
                    registryBaseApp = getUserConfigElementValue(GetText(3040));
                    if (string.IsNullOrEmpty(registryBaseApp))
                        registryBaseApp = GetText(3076);
                }
                return registryBaseApp;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set {
                registryBaseApp = value;
            }
        }

        /// <summary>
        /// Reads one element's text from the client settings section named by GetText(3178). Only
        /// the element lookup is inside the try. A missing element makes Get return null, ends in
        /// the catch and yields an empty string. A missing section makes the Settings access throw
        /// before the try, so that exception reaches the caller.
        /// </summary>
        public static string getUserConfigElementValue(string ElementToGet) {
            SettingElementCollection settings = ((ClientSettingsSection)ConfigurationManager.GetSection(GetText(3178))).Settings;
            string value;
            try {
                value = settings.Get(ElementToGet).Value.ValueXml.InnerText;
            }
            catch (Exception) {
                value = "";
            }
            return value;
        }

        /// <summary>
        /// A missing value defaults to the text False. A stored value that Conversions.ToBoolean
        /// cannot read throws InvalidCastException to the caller.
        /// </summary>
        public static bool ComputerSyncs {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                return Conversions.ToBoolean(GetRegistryValue(GetText(3262), "False"));
            }
        }

        /// <summary>
        /// These properties return the layered registry value as it is, which is an empty string
        /// when neither layer holds it.
        /// </summary>
        public static string SyncTransport {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                return GetRegistryValue(GetText(3292));
            }
        }

        public static string LocalDocumentFolder {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                return GetRegistryValue(GetText(3322));
            }
        }

        public static string RemoteDocumentPath {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                return GetRegistryValue(GetText(3364));
            }
        }

        public static string UserFiles {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                return GetRegistryValue(GetText(3404));
            }
        }

        /// <summary>
        /// Looks in the per-user path first and falls back to the application path; the
        /// three-argument overload handles missing keys and values.
        /// </summary>
        public static string GetRegistryValue(string keyToRetrieve)
        {
            return GetRegistryValue(RegistryBase_User, RegistryBase_App, keyToRetrieve);
        }
        /// <summary>
        /// The lookup never returns null, so the default is used exactly when neither registry
        /// layer holds a non-empty value.
        /// </summary>
        public static string GetRegistryValue(string keyToRetrieve, string defaultValue)
        {
            string result;
            string value = GetRegistryValue(RegistryBase_User, RegistryBase_App, keyToRetrieve);
            if (!string.IsNullOrEmpty(value))
                result = value;
            else
                result = defaultValue;
            return result;
        }

        /// <summary>
        /// Each path is a full key name that starts with its root hive, as Registry.GetValue
        /// expects. When a key is missing GetValue returns null and ToString throws, and the empty
        /// catch leaves value empty. An empty string in the user layer counts as missing, so the
        /// base layer is read as well. Example: with the user key absent and the base holding 5 the
        /// result is "5"; with both absent it is an empty string.
        /// </summary>
        public static string GetRegistryValue(string registryUserSettings, string registryBase, string keyToRetrieve)
        {
            string value = string.Empty;
            try
            {
                value = MyComputer.Registry.GetValue(registryUserSettings, keyToRetrieve, "").ToString();
            }
            catch (Exception)
            {
            }
            if (value.Equals(string.Empty))
            {
                try
                {
                    value = MyComputer.Registry.GetValue(registryBase, keyToRetrieve, "").ToString();
                }
                catch (Exception)
                {
                }
            }
            return value;
        }

        /// <summary>
        /// Writes through the layered scheme of the four-argument overload, using the current base
        /// properties.
        /// </summary>
        public static void SetRegistryValue(string keyToSet, string ValueToSet)
        {
            SetRegistryValue(RegistryBase_User, RegistryBase_App, keyToSet, ValueToSet);
        }

        /// <summary>
        /// Keeps a value in the per-user layer only when it differs from the application base. If
        /// the base has no value yet, the value is written there first, and a failed write is
        /// ignored. The base is then re-read. If it now equals valueToSet, the user value is
        /// deleted so reads fall through to the base; otherwise the value goes to the user path.
        /// Example: base empty, set "A" writes the base and removes any user value; base "A", set
        /// "B" keeps the base and writes "B" for the user.
        /// </summary>
        public static void SetRegistryValue(string registryUserSettings, string registryBase, string keyToSet, string valueToSet) {
            // Unlike the writes, this read is not wrapped in a try, so an exception from it
            // reaches the caller.
            object baseValue = MyComputer.Registry.GetValue(registryBase, keyToSet, "");
            if (baseValue == null || baseValue.Equals(""))
            {
                try
                {
                    MyComputer.Registry.SetValue(registryBase, keyToSet, valueToSet);
                }
                catch (Exception)
                {
                }
            }
            baseValue = MyComputer.Registry.GetValue(registryBase, keyToSet, "");
            // Equals compares against a string, so a base value stored as another registry type
            // never matches and the user path is written instead.
            if (baseValue != null && baseValue.Equals(valueToSet))
            {
                RegistryKey userKey = null;
                try
                {
                    // Mid from position 19 drops the first 18 characters, the length of
                    // HKEY_CURRENT_USER\, so the rest can be opened relative to CurrentUser with
                    // write access.
                    string subKeyName = Strings.Mid(registryUserSettings, 19);
                    userKey = MyComputer.Registry.CurrentUser.OpenSubKey(subKeyName, true);
                    // DeleteValue throws ArgumentException when the value does not exist. That
                    // case is caught, so a missing user value is not an error.
                    if (userKey != null)
                        userKey.DeleteValue(keyToSet);
                }
                catch (ArgumentException)
                {
                }
                finally
                {
                    if (userKey != null)
                        userKey.Close();
                }
            }
            else
            {
                try
                {
                    MyComputer.Registry.SetValue(registryUserSettings, keyToSet, valueToSet);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Reads a database option rather than the registry. An empty result means disabled, and
        /// that includes the empty default when the query fails or finds nothing. Other text goes
        /// through Conversions.ToBoolean, which throws for text that is neither boolean nor
        /// numeric.
        /// </summary>
        public static bool TyroEftposEnabled()
        {
            bool enabled;
            string value = getDBOptionValue(GetText(3426), "");
            if (!value.Equals(string.Empty))
                enabled = Conversions.ToBoolean(value);
            else
                enabled = false;
            return enabled;
        }

        /// <summary>
        /// Reads one fixed full registry path directly, without the user and application layering.
        /// A missing key or value gives an empty or null result, which TyroEftposAvailable tests
        /// with IsNullOrEmpty.
        /// </summary>
        public static string TyroInstallLocation()
        {
            return Conversions.ToString(MyComputer.Registry.GetValue(GetText(3464), GetText(3532), ""));
        }

        /// <summary>
        /// True only when all three checks pass: the database option is on, the install location is
        /// set, and the executable path built from it with two fixed segments exists on disk.
        /// </summary>
        public static bool TyroEftposAvailable() {
            bool available;
            string installLocation, executablePath;
            if (TyroEftposEnabled())
            {
                installLocation = TyroInstallLocation();
                if (!string.IsNullOrEmpty(installLocation))
                {
                    executablePath = Path.Combine(Path.Combine(installLocation, GetText(3556)), GetText(3566));
                    available = MyComputer.FileSystem.FileExists(executablePath);
                }
                else
                {
                    available = false;
                }
            }
            else
            {
                available = false;
            }
            return available;
        }

        /// <summary>
        /// The local and network server getters share one default server text, which an empty or
        /// missing registry value selects.
        /// </summary>
        public static string getNetworkSQLServer()
        {
            string server = GetRegistryValue(GetText(3598));
            if (string.IsNullOrEmpty(server))
                server = GetText(3634);
            return server;
        }

        public static string getLocalSQLServer()
        {
            string server = GetRegistryValue(GetText(3646));
            if (string.IsNullOrEmpty(server))
                server = GetText(3634);
            return server;
        }

        /// <summary>
        /// Like the server getters, both database-name getters fall back to the same default name.
        /// </summary>
        public static string getNetworkDBName()
        {
            string dbName = GetRegistryValue(GetText(3678));
            if (string.IsNullOrEmpty(dbName))
                dbName = GetText(3708);
            return dbName;
        }


        public static string getLocalDBName()
        {
            string dbName = GetRegistryValue(GetText(3732));
            if (string.IsNullOrEmpty(dbName))
                dbName = GetText(3708);
            return dbName;
        }


        /// <summary>
        /// The stored local user name is returned as it is, not decrypted. The default covers both
        /// an empty value and an exception from the lookup.
        /// </summary>
        public static string getLocalDBUsername()
        {
            string userName;
            try
            {
                userName = GetRegistryValue(GetText(3758));
                if (string.IsNullOrEmpty(userName))
                    userName = GetText(2872);
            }
            catch (Exception)
            {
                userName = GetText(2872);
            }
            return userName;
        }

        /// <summary>
        /// The local, local report and parameterless network strings share one format with four
        /// placeholders, in the order server, database, user, password.
        /// </summary>
        static string GetLocalConnectionString() {
            return string.Format(GetText(3792), getLocalSQLServer(), getLocalDBName(), getLocalDBUsername(), getLocalDBPassword());
        }

        /// <summary>
        /// Keeps the local server and database but always uses two fixed credential texts instead
        /// of the registry ones.
        /// </summary>
        static string GetLocalReportConnectionString() {
            return string.Format(GetText(3792), getLocalSQLServer(), getLocalDBName(), GetText(3972), GetText(4010));
        }

        static string GetNetworkConnectionString() {
            return string.Format(GetText(3792), getNetworkSQLServer(), getNetworkDBName(), getNetworkDBUsername(), getNetworkDBPassword());
        }

        /// <summary>
        /// Takes the local server registry value and falls back to the network server value, not to
        /// the default server text, so with both missing the server is empty. The credentials are
        /// fixed texts from GetText.
        /// </summary>
        static string GetAdminConnectionString() {
            string server = GetRegistryValue(GetText(3646));
            if (string.IsNullOrEmpty(server))
                server = GetRegistryValue(GetText(3598));
            return string.Format(GetText(4038), server, GetText(4224), GetText(2780));
        }

        /// <summary>
        /// Like getAdminCommandForLocalSQLServer, this returns an unopened connection that the
        /// caller must close.
        /// </summary>
        public static SqlCommand getNetworkDBCommandForRestore()
        {
            SqlCommand command = new SqlCommand();
            SqlConnection connection = new SqlConnection();
            connection.ConnectionString = GetRestoreConnectionString();
            command.Connection = connection;
            return command;
        }

        /// <summary>
        /// Same format and credentials as GetAdminConnectionString, but the fallback is the default
        /// server text rather than the network server value.
        /// </summary>
        static string GetRestoreConnectionString() {
            string server = GetRegistryValue(GetText(3646));
            if (string.IsNullOrEmpty(server))
                server = GetText(3634);
            return string.Format(GetText(4038), server, GetText(4224), GetText(2780));
        }

        public static double GetSMSCreditRate()
        {
            double rate;
            string value = GetRegistryValue(GetText(4232));
            if (!string.IsNullOrEmpty(value))
                rate = Conversions.ToDouble(value);
            else
                rate = 2.3;
            return rate;
        }

        /// <summary>
        /// Every path returns GetText(4296) except an exact match on GetText(4304), which returns
        /// GetText(4312). A failed query returns the default passed to getDBOptionValue and so
        /// lands on the common result too.
        /// </summary>
        public static string GetCountry()
        {
            string country;
            string value = getDBOptionValue(GetText(4262), GetText(4288));
            if (string.IsNullOrEmpty(value))
                country = GetText(4296);
            else if (value == GetText(4288))
                country = GetText(4296);
            else if (value == GetText(4304))
                country = GetText(4312);
            else
                country = GetText(4296);
            return country;
        }

        /// <summary>
        /// The registry value is lower-cased before the comparison, so its casing does not matter.
        /// GetInvoiceNumberingPerLocation compares against the same text to mean true.
        /// </summary>
        public static bool IncludeInactiveClientsInClientList()
        {
            return GetRegistryValue(GetText(4320)).ToLower() == GetText(4392);
        }

        /// <summary>
        /// Opens a network connection with the given connect timeout and runs a fixed statement.
        /// Any failure, from login to statement, returns false. Close does nothing on a connection
        /// that never opened, and disposing the command does not close its connection, which is why
        /// the finally is needed.
        /// </summary>
        public static bool canConnectToNetworkDatabase(int ConnectTimeout = 30)
        {
            bool canConnect;
            using (SqlCommand command = getNetworkDBCommand(ConnectTimeout))
            {
                command.CommandText = GetText(4404);
                try
                {
                    command.Connection.Open();
                    command.ExecuteNonQuery();
                    canConnect = true;
                }
                catch (Exception)
                {
                    canConnect = false;
                }
                finally
                {
                    command.Connection.Close();
                }
            }
            return canConnect;
        }

        /// <summary>
        /// Returns the scalar from a fixed query as an int, or -1 on any failure. That includes a
        /// result Conversions.ToInteger cannot convert, such as DBNull. A null result (no rows)
        /// converts to 0, not -1.
        /// </summary>
        public static int getNetworkDBVersion()
        {
            int version;
            using (SqlCommand command = getNetworkDBCommand())
            {
                try
                {
                    command.CommandType = CommandType.Text;
                    command.CommandText = GetText(4490);
                    command.Connection.Open();
                    version = Conversions.ToInteger(command.ExecuteScalar());
                }
                catch (Exception)
                {
                    version = -1;
                }
                finally
                {
                    command.Connection.Close();
                }
            }
            return version;
        }

        /// <summary>
        /// This overload uses the connection string without an explicit timeout. Both overloads
        /// return an unopened connection that the caller owns.
        /// </summary>
        public static SqlCommand getNetworkDBCommand()
        {
            SqlCommand command = new SqlCommand();
            SqlConnection connection = new SqlConnection();
            connection.ConnectionString = GetNetworkConnectionString();
            command.Connection = connection;
            return command;
        }

        public static SqlCommand getNetworkDBCommand(int ConnectTimeout)
        {
            SqlCommand command = new SqlCommand();
            SqlConnection connection = new SqlConnection();
            connection.ConnectionString = GetNetworkConnectionString(ConnectTimeout);
            command.Connection = connection;
            return command;
        }

        /// <summary>
        /// Lower-cases the registry value before comparing, so its casing does not matter. A
        /// missing value is compared as an empty string.
        /// </summary>
        public static bool getIsNetworkVersion()
        {
            return GetRegistryValue(GetText(4536)).ToLower() == GetText(4562);
        }

        /// <summary>
        /// Chooses between two argument formats. With UpdateScopes the minimum version is left out;
        /// otherwise DBVersionMin fills the fifth placeholder. Both carry the local server,
        /// database and credentials from the same getters as the local connection string.
        /// </summary>
        public static string getUpdaterArguments(bool UpdateScopes, int DBVersionMin)
        {
            string arguments = "";
            if (UpdateScopes)
                arguments = string.Format(GetText(4674), getLocalSQLServer(), getLocalDBName(), getLocalDBUsername(), getLocalDBPassword());
            else
                arguments = string.Format(GetText(4580), getLocalSQLServer(), getLocalDBName(), getLocalDBUsername(), getLocalDBPassword(), DBVersionMin);
            return arguments;
        }

        /// <summary>
        /// Runs a fixed sequence of statements on one admin connection: three always, formatted
        /// with the database name, then the user and password, then the database name again, and
        /// five more unless DropOnly. They run in order with no catch, so the first failure skips
        /// the rest and propagates after the finally closes the connection. The SpinWait is a busy
        /// loop of 5000 iterations, not a 5000 ms delay.
        /// </summary>
        public static void DropAndCreateLocalSQLDatabase(bool DropOnly = false)
        {
            using (SqlCommand command = getAdminCommandForLocalSQLServer())
            {
                try
                {
                    string dbName = getLocalDBName();
                    string userName = getLocalDBUsername();
                    string password = getLocalDBPassword();
                    command.Connection.Open();
                    command.CommandText = string.Format(GetText(4770), dbName);
                    command.ExecuteNonQuery();
                    command.CommandText = string.Format(GetText(5018), userName, password);
                    command.ExecuteNonQuery();
                    command.CommandText = string.Format(GetText(5250), dbName);
                    command.ExecuteNonQuery();
                    if (!DropOnly)
                    {
                        command.CommandText = string.Format(GetText(5416), dbName);
                        command.ExecuteNonQuery();
                        command.CommandText = string.Format(GetText(5462), dbName);
                        command.ExecuteNonQuery();
                        command.CommandText = string.Format(GetText(5542), dbName);
                        command.ExecuteNonQuery();
                        command.CommandText = string.Format(GetText(5560), userName);
                        command.ExecuteNonQuery();
                        command.CommandText = string.Format(GetText(5622), userName);
                        command.ExecuteNonQuery();
                    }
                    System.Threading.Thread.SpinWait(5000);
                }
                finally
                {
                    command.Connection.Close();
                }
            }
        }

        /// <summary>
        /// Public entry points for local database commands. The connection is created but not
        /// opened, so the caller opens and closes it.
        /// </summary>
        public static IDbCommand getDBCommand()
        {
            return CreateDBCommand();
        }

        public static IDbCommand getDBReportCommand()
        {
            return CreateDBReportCommand();
        }

        static IDbCommand CreateDBCommand() {
            SqlCommand command = new SqlCommand();
            IDbConnection connection = new SqlConnection();
            connection.ConnectionString = GetDBConnectionString();
            ((IDbCommand)command).Connection = connection;
            return command;
        }

        /// <summary>
        /// Same as CreateDBCommand except for the connection string, which carries the fixed report
        /// credentials.
        /// </summary>
        static IDbCommand CreateDBReportCommand() {
            SqlCommand command = new SqlCommand();
            IDbConnection connection = new SqlConnection();
            connection.ConnectionString = GetDBReportConnectionString();
            ((IDbCommand)command).Connection = connection;
            return command;
        }

        /// <summary>
        /// Reads the same registry value as LocalDocumentFolder and makes sure it ends with a fixed
        /// suffix.
        /// </summary>
        public static string getDocumentStorageLocal()
        {
            string path = GetRegistryValue(GetText(3322));
            AppendDocumentFolder(ref path);
            return path;
        }

        /// <summary>
        /// Same as getDocumentStorageLocal, for the registry value behind RemoteDocumentPath.
        /// </summary>
        public static string getDocumentStorageNetwork()
        {
            string path = GetRegistryValue(GetText(3364));
            AppendDocumentFolder(ref path);
            return path;
        }

        /// <summary>
        /// Leaves the path unchanged if its lower-cased form already ends with GetText(5708).
        /// Otherwise it appends one of two texts, chosen by whether the path ends with
        /// GetText(5730). Only the path is lower-cased for the first check, not the suffix text.
        /// </summary>
        static void AppendDocumentFolder(ref string path) {
            if (path.ToLower().EndsWith(GetText(5708)))
                return;
            if (path.EndsWith(GetText(5730)))
                path = path + GetText(5736);
            else
                path = path + GetText(5758);
        }

        /// <summary>
        /// Doubles each single quote for use inside a quoted SQL literal, so O'Neil becomes
        /// O''Neil; null stays null.
        /// </summary>
        static string EscapeSqlValue(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Runs a fixed single-value query for the named option on a new local connection. Any
        /// exception returns DefaultValue. A null scalar, meaning no matching row, also becomes
        /// DefaultValue, so the result is null only when DefaultValue itself is null.
        /// </summary>
        public static string getDBOptionValue(string OptionToGet, string DefaultValue = "")
        {
            string value = null;
            IDbCommand command = getDBCommand();
            string commandText = string.Format(GetText(5782), EscapeSqlValue(OptionToGet));
            try
            {
                command.CommandText = commandText;
                command.Connection.Open();
                value = Conversions.ToString(command.ExecuteScalar());
            }
            catch (Exception)
            {
                value = DefaultValue;
            }
            finally
            {
                command.Connection.Close();
            }
            if (value == null)
                value = DefaultValue;
            return value;
        }

        /// <summary>
        /// Inserts or updates an option: a count query picks between an insert and an update, and
        /// success returns 0. A SqlException, including one from opening the connection, switches
        /// to a fallback that reads a scalar, adds 1 and inserts the option with that number as an
        /// explicit id. An exception thrown inside that catch block is not handled by the next
        /// catch clause; it reaches the caller after the finally closes the connection. Any other
        /// exception returns -1.
        /// </summary>
        public static int setDBOptionValue(string DBOption, string DBOptionValue)
        {
            int result;
            IDbCommand command = getDBCommand();
            string commandText = string.Format(GetText(5910), EscapeSqlValue(DBOption));
            try
            {
                command.CommandText = commandText;
                command.Connection.Open();
                if (Conversions.ToInteger(command.ExecuteScalar()) == 0)
                {
                    command.CommandText = string.Format(GetText(6052), EscapeSqlValue(DBOption), EscapeSqlValue(DBOptionValue));
                }
                else
                {
                    command.CommandText = string.Format(GetText(6192), EscapeSqlValue(DBOptionValue), EscapeSqlValue(DBOption));
                }
                command.ExecuteNonQuery();
                result = 0;
            }
            catch (SqlException)
            {
                // The connection is opened only if the failure left it closed, because opening a
                // connection that is already open throws.
                command.CommandText = GetText(6334);
                if (command.Connection.State != ConnectionState.Open)
                    command.Connection.Open();
                // A null scalar converts to 0, giving an id of 1. checked makes an Int32.MaxValue
                // result throw OverflowException instead of wrapping.
                int nextID = checked(Conversions.ToInteger(command.ExecuteScalar()) + 1);
                command.CommandText = string.Format(GetText(6412), EscapeSqlValue(DBOption), EscapeSqlValue(DBOptionValue), nextID);
                command.ExecuteNonQuery();
                result = 0;
            }
            catch (Exception)
            {
                result = -1;
            }
            finally
            {
                command.Connection.Close();
            }
            return result;
        }

        /// <summary>
        /// Runs one fixed statement on the local database. Failures propagate after the connection
        /// is closed.
        /// </summary>
        public static void CreateAppointmentsDeletedTable()
        {
            using (IDbCommand command = getDBCommand())
            {
                try
                {
                    command.CommandText = GetText(6586);
                    command.Connection.Open();
                    command.ExecuteNonQuery();
                }
                finally
                {
                    command.Connection.Close();
                }
            }
        }

        /// <summary>
        /// Increments the stored client counter and formats the new value. The counter is read,
        /// incremented and written back, then read again for formatting. The inner format string
        /// joins GetText pieces around a middle text left-padded with zeros to the width stored in
        /// a separate option. PadLeft adds zeros only when that width exceeds the text's length.
        /// The formatted number then fills the template option. An empty counter or width option
        /// fails integer conversion and throws to the caller.
        /// </summary>
        public static string GetNextFormattedClientID()
        {
            setDBOptionValue(GetText(9232), string.Format(GetText(9278), checked(Conversions.ToInteger(getDBOptionValue(GetText(9232), "")) + 1)));
            return string.Format(getDBOptionValue(GetText(9288), ""), string.Format(GetText(9320) + GetText(9330).PadLeft(Conversions.ToInteger(getDBOptionValue(GetText(9336), "")), '0') + GetText(9380), Conversions.ToInteger(getDBOptionValue(GetText(9232), ""))));
        }

        /// <summary>
        /// Undoes one GetNextFormattedClientID increment by decrementing with checked arithmetic.
        /// The counter has no lower bound here.
        /// </summary>
        public static void ResetNextClientID() {
            setDBOptionValue(GetText(9232), string.Format(GetText(9278), checked(Conversions.ToInteger(getDBOptionValue(GetText(9232), "")) - 1)));
        }

        /// <summary>
        /// These three getters read registry values through the layers. Only the password is
        /// decrypted, and its Decrypt exceptions reach the caller.
        /// </summary>
        public static string getArgusDBLocation()
        {
            return GetRegistryValue(GetText(9386));
        }

        public static string getArgusDBPassword()
        {
            return Decrypt(GetRegistryValue(GetText(9432)), true);
        }

        public static string getArgusDBComputerName()
        {
            return GetRegistryValue(GetText(9462));
        }

        /// <summary>
        /// Maps 1 to 9 onto the key fields loaded by the static constructor, and 10 onto the
        /// unscrambled passphrase used by Encrypt and Decrypt. Any other number, including 0 and
        /// negatives, returns an empty string.
        /// </summary>
        public static string getK(int no)
        {
            string key;
            switch (no)
            {
                case 1:
                    key = key1;
                    break;
                case 2:
                    key = key2;
                    break;
                case 3:
                    key = key3;
                    break;
                case 4:
                    key = key4;
                    break;
                case 5:
                    key = key5;
                    break;
                case 6:
                    key = key6;
                    break;
                case 7:
                    key = key7;
                    break;
                case 8:
                    key = key8;
                    break;
                case 9:
                    key = key9;
                    break;
                case 10:
                    key = US(scrambledPassphrase);
                    break;
                default:
                    key = "";
                    break;
            }
            return key;
        }

        /// <summary>
        /// Formats the client Guid into the query and returns the scalar as a date. No row or a
        /// database null gives DateTime.MinValue. The second using disposes the connection as well,
        /// which disposing the command alone would not; exceptions are not caught.
        /// </summary>
        public static DateTime GetNextAppointmentDate(Guid ClientGUID) {
            DateTime nextDate;
            using (IDbCommand command = getDBCommand())
            using (command.Connection)
            {
                command.CommandType = CommandType.Text;
                command.CommandText = string.Format(GetText(9516), ClientGUID);
                command.Connection.Open();
                object result = command.ExecuteScalar();
                command.Connection.Close();
                if (result == null || result is DBNull)
                    nextDate = DateTime.MinValue;
                else
                    nextDate = Conversions.ToDate(result);
            }
            return nextDate;
        }

        /// <summary>
        /// Same query pattern with its own statement. No result gives a fixed text. Otherwise the
        /// date fills three placeholders: the DateTime itself twice and its current-culture short
        /// date string once, so the format text decides how it is shown.
        /// </summary>
        public static string GetNextAppointmentDateTime(Guid ClientGUID)
        {
            string nextDateTime;
            using (IDbCommand command = getDBCommand())
            using (command.Connection)
            {
                command.CommandType = CommandType.Text;
                command.CommandText = string.Format(GetText(9842), ClientGUID);
                command.Connection.Open();
                object result = command.ExecuteScalar();
                command.Connection.Close();
                if (result == null || result is DBNull)
                    nextDateTime = GetText(10178);
                else
                    nextDateTime = string.Format(GetText(10188), Conversions.ToDate(result), Conversions.ToDate(result).ToShortDateString(), Conversions.ToDate(result));
            }
            return nextDateTime;
        }

        /// <summary>
        /// Local counterpart of getNetworkDBVersion with its own query text: -1 on any failure, 0
        /// for a null result.
        /// </summary>
        public static int getLocalDBVersion()
        {
            int version;
            using (IDbCommand command = getDBCommand())
            {
                try
                {
                    command.CommandType = CommandType.Text;
                    command.CommandText = GetText(10240);
                    command.Connection.Open();
                    version = Conversions.ToInteger(command.ExecuteScalar());
                }
                catch (Exception)
                {
                    version = -1;
                }
                finally
                {
                    command.Connection.Close();
                }
            }
            return version;
        }

        /// <summary>
        /// Queries the local server through the admin connection and prefixes the result with a
        /// fixed text; any failure returns an empty string. A null scalar converts to null, so the
        /// result is then just the prefix.
        /// </summary>
        public static string getInstanceName()
        {
            string instanceName;
            using (IDbCommand command = getAdminCommandForLocalSQLServer())
            using (command.Connection)
            try
            {
                command.CommandText = GetText(10302);
                command.Connection.Open();
                instanceName = Conversions.ToString(command.ExecuteScalar());
                command.Connection.Close();
                instanceName = GetText(10380) + instanceName;
            }
            catch (Exception)
            {
                instanceName = string.Empty;
            }
            return instanceName;
        }

        /// <summary>
        /// True if a local connection opens and runs the query text that getNetworkDBVersion also
        /// uses; the scalar itself is discarded.
        /// </summary>
        public static bool canConnectToLocalDatabase()
        {
            bool canConnect;
            using (IDbCommand command = getDBCommand())
            {
                try
                {
                    command.CommandType = CommandType.Text;
                    command.CommandText = GetText(4490);
                    command.Connection.Open();
                    command.ExecuteScalar();
                    canConnect = true;
                }
                catch (Exception)
                {
                    canConnect = false;
                }
                finally
                {
                    command.Connection.Close();
                }
            }
            return canConnect;
        }

        /// <summary>
        /// Runs three fixed statements, the third stamped with the current local time formatted by
        /// GetText(11122), then RunTableCommands for fourteen tables in this order. There is no
        /// catch, so the first failing statement stops everything after it and propagates. The
        /// finally closes the connection only when it is open.
        /// </summary>
        public static void DeleteAppointmentsTable()
        {
            using (IDbCommand command = getDBCommand())
            {
                try
                {
                    command.Connection.Open();
                    command.CommandText = GetText(10396);
                    command.ExecuteNonQuery();
                    command.CommandText = GetText(10634);
                    command.ExecuteNonQuery();
                    command.CommandText = string.Format(GetText(10750), Strings.Format(DateAndTime.Now, GetText(11122)));
                    command.ExecuteNonQuery();
                    RunTableCommands(command, GetText(11156));
                    RunTableCommands(command, GetText(11182));
                    RunTableCommands(command, GetText(11226));
                    RunTableCommands(command, GetText(11242));
                    RunTableCommands(command, GetText(11284));
                    RunTableCommands(command, GetText(11296));
                    RunTableCommands(command, GetText(11324));
                    RunTableCommands(command, GetText(11390));
                    RunTableCommands(command, GetText(11432));
                    RunTableCommands(command, GetText(11476));
                    RunTableCommands(command, GetText(11514));
                    RunTableCommands(command, GetText(11556));
                    RunTableCommands(command, GetText(11602));
                    RunTableCommands(command, GetText(11632));
                }
                finally
                {
                    if (command.Connection.State == ConnectionState.Open)
                        command.Connection.Close();
                }
            }
        }

        /// <summary>
        /// Runs twelve statements formatted with the table name on the caller's already open
        /// connection. For the table named by GetText(11632), which DeleteAppointmentsTable passes
        /// last, two extra fixed statements run first.
        /// </summary>
        static void RunTableCommands(IDbCommand command, string tableName) {
            if (tableName == GetText(11632))
            {
                command.CommandText = GetText(11660);
                command.ExecuteNonQuery();
                command.CommandText = GetText(12228);
                command.ExecuteNonQuery();
            }
            command.CommandText = string.Format(GetText(12792), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(13056), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(13354), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(13640), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(13958), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(14244), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(14562), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(14876), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(15174), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(15460), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(15778), tableName);
            command.ExecuteNonQuery();
            command.CommandText = string.Format(GetText(16030), tableName);
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Deletes a per-user registry subtree and ignores any failure, such as the key not
        /// existing. It then deletes two fixed files, where present, from the folder formatted from
        /// UserFileLocation and UserID. Errors while deleting the files are not caught.
        /// </summary>
        public static void ResetLayouts(string UserFileLocation, int UserID)
        {
            try
            {
                MyComputer.Registry.CurrentUser.DeleteSubKeyTree(GetText(16318));
            }
            catch (Exception)
            {
            }
            string userFolder = string.Format(GetText(16398), UserFileLocation, UserID);
            string layoutFile = Path.Combine(userFolder, GetText(16416));
            if (MyComputer.FileSystem.FileExists(layoutFile))
                MyComputer.FileSystem.DeleteFile(layoutFile);
            layoutFile = Path.Combine(userFolder, GetText(16456));
            if (MyComputer.FileSystem.FileExists(layoutFile))
                MyComputer.FileSystem.DeleteFile(layoutFile);
        }

        /// <summary>
        /// Last value returned by GetUserID. It is rewritten on every call and read nowhere else in
        /// this class.
        /// </summary>
        static int userID;
        /// <summary>
        /// Reads the user id from the same client settings section as getUserConfigElementValue,
        /// and a missing element gives 1. Unlike that method it catches nothing, so a missing
        /// section or non-numeric text throws.
        /// </summary>
        public static int GetUserID()
        {
            SettingElement setting = ((ClientSettingsSection)ConfigurationManager.GetSection(GetText(3178))).Settings.Get(GetText(16498));
            if (setting == null || setting.Value.ValueXml.InnerText == null)
                userID = 1;
            else
                userID = Conversions.ToInteger(setting.Value.ValueXml.InnerText);
            return userID;
        }

        /// <summary>
        /// Each Get* wrapper returns 1 when its query throws. Each Query* helper returns 1 when the
        /// scalar is not numeric, such as null or DBNull. A numeric result is converted to int as
        /// it is, with no increment here.
        /// </summary>
        public static int GetNextInvoiceID() {
            int nextID;
            try
            {
                nextID = QueryNextInvoiceID();
            }
            catch (Exception) {
                nextID = 1;
            }
            return nextID;
        }

        /// <summary>
        /// The unit of work on the default XPO data layer exists only for the scalar query and is
        /// disposed before the result is examined.
        /// </summary>
        static int QueryNextInvoiceID() {
            int nextID;
            object result;
            using (UnitOfWork unitOfWork = new UnitOfWork(XpoDefault.DataLayer))
                result = unitOfWork.ExecuteScalar(GetText(16518));
            if (Versioned.IsNumeric(result))
                nextID = Conversions.ToInteger(result);
            else
                nextID = 1;
            return nextID;
        }

        /// <summary>
        /// Same pattern as GetNextInvoiceID, with the payment query.
        /// </summary>
        public static int GetNextPaymentID()
        {
            int nextID;
            try
            {
                nextID = QueryNextPaymentID();
            }
            catch (Exception)
            {
                nextID = 1;
            }
            return nextID;
        }

        static int QueryNextPaymentID()
        {
            int nextID;
            object result;
            using (UnitOfWork unitOfWork = new UnitOfWork(XpoDefault.DataLayer))
                result = unitOfWork.ExecuteScalar(GetText(16748));
            if (Versioned.IsNumeric(result))
                nextID = Conversions.ToInteger(result);
            else
                nextID = 1;
            return nextID;
        }

        /// <summary>
        /// Same pattern, with the location number appended as text directly after the query text;
        /// location 7 appends "7".
        /// </summary>
        public static int GetNextInvoiceIDByLocationID(int LocationID) {
            int nextID;
            try
            {
                nextID = QueryNextInvoiceIDByLocationID(LocationID);
            }
            catch (Exception)
            {
                nextID = 1;
            }
            return nextID;
        }

        static int QueryNextInvoiceIDByLocationID(int locationID) {
            int nextID;
            object result;
            using (UnitOfWork unitOfWork = new UnitOfWork(XpoDefault.DataLayer))
                result = unitOfWork.ExecuteScalar(GetText(16978) + Conversions.ToString(locationID));
            if (Versioned.IsNumeric(result))
                nextID = Conversions.ToInteger(result);
            else
                nextID = 1;
            return nextID;
        }

        /// <summary>
        /// Same pattern as GetNextInvoiceIDByLocationID, with the payment query.
        /// </summary>
        public static int GetNextPaymentIDByLocationID(int LocationID)
        {
            int nextID;
            try
            {
                nextID = QueryNextPaymentIDByLocationID(LocationID);
            }
            catch (Exception)
            {
                nextID = 1;
            }
            return nextID;
        }

        static int QueryNextPaymentIDByLocationID(int locationID) {
            int nextID;
            object result;
            using (UnitOfWork unitOfWork = new UnitOfWork(XpoDefault.DataLayer))
                result = unitOfWork.ExecuteScalar(GetText(17202) + Conversions.ToString(locationID));
            if (Versioned.IsNumeric(result))
                nextID = Conversions.ToInteger(result);
            else
                nextID = 1;
            return nextID;
        }

        /// <summary>
        /// Same pattern as GetNextInvoiceID, with the refund query.
        /// </summary>
        public static int GetNextRefundID()
        {
            int nextID;
            try
            {
                nextID = QueryNextRefundID();
            }
            catch (Exception)
            {
                nextID = 1;
            }
            return nextID;
        }

        static int QueryNextRefundID() {
            int nextID;
            object result;
            using (UnitOfWork unitOfWork = new UnitOfWork(XpoDefault.DataLayer))
                result = unitOfWork.ExecuteScalar(GetText(17426));
            if (Versioned.IsNumeric(result))
                nextID = Conversions.ToInteger(result);
            else
                nextID = 1;
            return nextID;
        }

        /// <summary>
        /// Same pattern as GetNextInvoiceIDByLocationID, with the refund query.
        /// </summary>
        public static int GetNextRefundIDByLocationID(int LocationID) {
            int nextID;
            try
            {
                nextID = QueryNextRefundIDByLocationID(LocationID);
            }
            catch (Exception)
            {
                nextID = 1;
            }
            return nextID;
        }

        static int QueryNextRefundIDByLocationID(int locationID) {
            int nextID;
            object result;
            using (UnitOfWork unitOfWork = new UnitOfWork(XpoDefault.DataLayer))
                result = unitOfWork.ExecuteScalar(GetText(17656) + Conversions.ToString(locationID));
            if (Versioned.IsNumeric(result))
                nextID = Conversions.ToInteger(result);
            else
                nextID = 1;
            return nextID;
        }

        /// <summary>
        /// Reads one value, lower-cases it and sets the static field. GetText(18048) gives false,
        /// and the text that means true in IncludeInactiveClientsInClientList gives true. Any other
        /// value leaves the field as the previous call left it. A failure gives false, including a
        /// null result, which throws on ToLower.
        /// </summary>
        public static bool GetInvoiceNumberingPerLocation()
        {
            IDbCommand command = getDBCommand();
            try
            {
                command.CommandText = GetText(17880);
                command.Connection.Open();
                string value = Conversions.ToString(command.ExecuteScalar()).ToLower();
                if (value == GetText(18048))
                    invoiceNumberingPerLocation = false;
                else if (value == GetText(4392))
                    invoiceNumberingPerLocation = true;
            }
            catch (Exception)
            {
                invoiceNumberingPerLocation = false;
            }
            finally
            {
                command.Connection.Close();
            }
            return invoiceNumberingPerLocation;
        }

        
        /// <summary>
        /// Cached result of GetInvoiceNumberingPerLocation. It starts false and keeps its last
        /// value when the stored text is not recognized.
        /// </summary>
        static bool invoiceNumberingPerLocation;
        /// <summary>
        /// Called only by the static constructor, before InitializeModule.
        /// </summary>
        internal static void InitializeRuntime() {
            KFDGFBNMJJIMJDKOBMKFBHECJDGILGPIILFD.JNJLPMLFMCIKPPICECLDJIDJHDGFFCMHAHCG.kLjw4iIsCLsZtxc4lksN0j();
        }
        /// <summary>
        /// Called by the static constructor and again by each instance constructor.
        /// </summary>
        internal static void InitializeModule()
        {
            GIKFNJHBAJEAMHFHOLFIENCBONEGMKKDOHGO.DCJGEECJNPHHHAMBFLFCJNJPDHPNEJNNKOCA.NLHAKFLLIIPLKLPKAJCKLILMFPBGOOAMHMEH();
        }

        /// <summary>
        /// Every fixed text in this class comes through here by numeric id. The result is cast to
        /// string, so a result of another type would throw InvalidCastException.
        /// </summary>
        internal static string GetText(int id)
        {
            return (string)MDKNOLMJIHAOOGKIBPAGIKFJHEMIPPOMFLDL.OBFMIKMJHHLBMPKGNFOFNCICLKNEKPMBHPBE.DNAHBJHLODABAAGAOBNAGFHGEJPDNLFCAIFG(id);
        }

        /// <summary>
        /// Cast to ServerComputer, which supplies the Registry and FileSystem access used
        /// throughout the class.
        /// </summary>
        static ServerComputer MyComputer
        {
            get
            {
                return (ServerComputer)DPOPHDIIDCDHCPBEMHBJELGPHPNMPKKIEAEG.MNBCOJMJNEAJAEMKOEPADAKCDPHAHABBKAGL.DJHILNMMFMFCHCBEEFPEHJNDOPDCLKPEDJGK;
            }
        }

        /// <summary>
        /// The flag values are distinct powers of two, so options combine with bitwise OR: Phones |
        /// Email is 3, and None (0) means no options.
        /// </summary>
        [System.Flags]
        public enum GoogleSyncIncludes
        {
            None = 0,
            Phones = 1,
            Email = 2,
            ApptNotes = 4,
            ConsultType = 8,
            ReferralQty = 16
        }

        public partial class GoogleSyncIncludesMetaData
        {
            /// <summary>
            /// Read as parallel arrays: Descriptions[i] describes Values[i].
            /// </summary>
            public static string[] Descriptions;
            public static Config.GoogleSyncIncludes[] Values;

            /// <summary>
            /// An instance only runs module initialization and the call below; the metadata itself
            /// lives in the static arrays.
            /// </summary>
            public GoogleSyncIncludesMetaData()
            {
                InitializeMetaDataModule();
                AENHFKOMDOELCJJKFJCDPBLMPIFDPLMEIOHL(this);
            }

            /// <summary>
            /// Finds the index of enumValue in Values and returns the description at that index. A
            /// value not present in Values, such as a combination that is not listed there, makes
            /// IndexOf return -1, and the array access throws IndexOutOfRangeException.
            /// </summary>
            public static string GetDescription(Config.GoogleSyncIncludes enumValue)
            {
                return Descriptions[Array.IndexOf(Values, enumValue)];
            }

            /// <summary>
            /// Calls the same initialization routine as Config.InitializeModule.
            /// </summary>
            internal static void InitializeMetaDataModule()
            {
                GIKFNJHBAJEAMHFHOLFIENCBONEGMKKDOHGO.DCJGEECJNPHHHAMBFLFCJNJPDHPNEJNNKOCA.NLHAKFLLIIPLKLPKAJCKLILMFPBGOOAMHMEH();
            }
        }
    }
}
