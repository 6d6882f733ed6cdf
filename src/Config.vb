Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Xml
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.OleDb
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB


Namespace MPLicense
Public Partial Class Config

#Region "Fields"

  ''' <summary>
  ''' Kept only in scrambled form. EncryptString, DecryptString and getK(10) pass it through
  ''' UnscrambleString at each use, so the field must hold the scrambled text rather than the key
  ''' itself.
  ''' </summary>
  Private Shared ReadOnly scrambledCryptoKey As String
  ''' <summary>
  ''' The nine storedKey fields are set once in the shared constructor and are read only through
  ''' getK, which maps the numbers 1 to 9 onto them.
  ''' </summary>
  Private Shared ReadOnly storedKey8 As String
  Private Shared ReadOnly storedKey6 As String
  Private Shared ReadOnly storedKey1 As String
  Private Shared ReadOnly storedKey7 As String
  Private Shared ReadOnly storedKey9 As String
  Private Shared ReadOnly storedKey2 As String
  Private Shared ReadOnly storedKey3 As String
  Private Shared ReadOnly storedKey4 As String
  Private Shared ReadOnly storedKey5 As String
  ''' <summary>
  ''' Public read-only value assigned in the shared constructor; nothing in this class reads it.
  ''' </summary>
  Public Shared ReadOnly EFTPOS_IDENTIFIER_GUID As String

  ''' <summary>
  ''' Backing field for RegistryBase_User. An empty value means the base is not resolved yet, so the
  ''' property getter looks it up again on its next read.
  ''' </summary>
  Private Shared registryBaseUser As String
  ''' <summary>
  ''' Backing field for RegistryBase_App. It starts as Nothing, which VB string equality treats as
  ''' equal to "", so the getter's first read resolves it the same way.
  ''' </summary>
  Private Shared registryBaseApp As String
  Private Shared localUserID As Integer
  ''' <summary>
  ''' Last result of GetInvoiceNumberingPerLocation. A stored option that is neither "true" nor
  ''' "false" leaves the previous value in place.
  ''' </summary>
  Private Shared invoiceNumberingPerLocation As Boolean

#End Region


#Region "Shared Constructor"
  ''' <summary>
  ''' Runs once before any shared member is used, so the keys exist before the first Encrypt,
  ''' Decrypt or getK call. Emptying registryBaseUser makes RegistryBase_User do its lazy lookup.
  ''' </summary>
  Shared Sub New()
    scrambledCryptoKey = "REPLACE_WITH_24CHAR_KEY!"
    storedKey8 = "YOUR_KEY_8"
    storedKey6 = "YOUR_KEY_6"
    storedKey1 = "YOUR_KEY_1"
    storedKey7 = "SMSMobiles"
    storedKey9 = "PLEASE BE MORE WISE AND LOOK AGAIN!"
    storedKey2 = "SMSEmails"
    storedKey3 = "YOUR_KEY_3"
    storedKey4 = "YOUR_KEY_4"
    storedKey5 = "default"
    EFTPOS_IDENTIFIER_GUID = "00000000-0000-0000-0000-000000000000"
    registryBaseUser = String.Empty
  End Sub
#End Region

#Region "Public Constructor"
  Public Sub New()
  End Sub
#End Region

#Region "Methods - General"
  ''' <summary>
  ''' Public wrapper. useHashing must match the value later passed to Decrypt, or the ciphertext
  ''' cannot be read back.
  ''' </summary>
  Public Shared Function Encrypt(ByVal toEncrypt As String, ByVal useHashing As Boolean) As String
    Return EncryptString(toEncrypt, useHashing)
  End Function

  ''' <summary>
  ''' Returns Base64 text of the TripleDES ciphertext. With ECB and PKCS7, the UTF-8 input is padded
  ''' up to the next multiple of 8 bytes, always adding at least one byte: 5 bytes become 8 (12
  ''' Base64 characters), and 8 bytes become 16 (24 characters).
  ''' </summary>
  Private Shared Function EncryptString(ByVal toEncrypt As String, ByVal useHashing As Boolean) As String
    Dim keyArray As Byte()
    Dim toEncryptArray As Byte() = Encoding.UTF8.GetBytes(toEncrypt)

    Dim key As String = UnscrambleString(scrambledCryptoKey)
    ' With hashing, the key text becomes a 16-byte MD5 digest, which TripleDES accepts whatever
    ' the text length. Without hashing, the raw UTF-8 bytes are used and must number 16 or 24, or
    ' assigning tdes.Key throws.
    If useHashing Then
      Dim hashmd5 As New MD5CryptoServiceProvider()
      keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(key))
      hashmd5.Clear()
    Else

      keyArray = Encoding.UTF8.GetBytes(key)
    End If

    Using tdes As New TripleDESCryptoServiceProvider()

      tdes.Key = keyArray
      tdes.Mode = CipherMode.ECB
      tdes.Padding = PaddingMode.PKCS7

      Dim transform As ICryptoTransform = tdes.CreateEncryptor
      Dim resultArray As Byte() = transform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length)
      tdes.Clear()
      Return Convert.ToBase64String(resultArray, 0, resultArray.Length)
    End Using
  End Function

  Public Shared Function Decrypt(ByVal cipherString As String, ByVal useHashing As Boolean) As String
    Return DecryptString(cipherString, useHashing)
  End Function

  ''' <summary>
  ''' Reverses EncryptString: Base64 to bytes, decryption with the same key derivation, then UTF-8
  ''' decoding. Text that is not Base64 throws FormatException. Ciphertext made with another key or
  ''' hashing choice yields different bytes and can fail the padding check with a
  ''' CryptographicException.
  ''' </summary>
  Private Shared Function DecryptString(ByVal cipherString As String, ByVal useHashing As Boolean) As String
    Dim keyArray As Byte()
    Dim toEncryptArray As Byte() = Convert.FromBase64String(cipherString)

    Dim key As String = UnscrambleString(scrambledCryptoKey)

    If useHashing Then


      Dim hashmd5 As New MD5CryptoServiceProvider()
      keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(key))
      hashmd5.Clear()
    Else
      keyArray = Encoding.UTF8.GetBytes(key)
    End If

    Using tdes As New TripleDESCryptoServiceProvider()
      tdes.Key = keyArray
      tdes.Mode = CipherMode.ECB
      tdes.Padding = PaddingMode.PKCS7

      Dim transform As ICryptoTransform = tdes.CreateDecryptor()
      Dim resultArray As Byte() = transform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length)
      tdes.Clear()

      Return UTF8Encoding.UTF8.GetString(resultArray)
    End Using
  End Function

  Public Shared Function getGoogleClientID() As String
    Return "YOUR_GOOGLE_CLIENT_ID"
  End Function
  Public Shared Function getGoogleClientSecret() As String
    Return "YOUR_GOOGLE_CLIENT_SECRET"
  End Function
  Public Shared Function getGoogleRedirectURI() As String
    Return "YOUR_GOOGLE_REDIRECT_URI"
  End Function
  Public Shared Function getXeroCertificatePassword() As String
    Return "YOUR_XERO_CERTIFICATE_PASSWORD"
  End Function
  Public Shared Function getMessageMediaPassword() As String
    Return "YOUR_MESSAGEMEDIA_PASSWORD"
  End Function
  ''' <summary>
  ''' Public names for the scrambling pair. US(OS(x)) returns x for any string, the empty one
  ''' included.
  ''' </summary>
  Public Shared Function OS(ByVal sInput As String) As String
    Return ScrambleString(sInput)
  End Function
  Public Shared Function US(ByVal sInput As String) As String
    Return UnscrambleString(sInput)
  End Function

  ''' <summary>
  ''' Takes every second character counting back from the end, then the ones it skipped. For "ABCDE"
  ''' the first loop reads positions 5, 3, 1 ("ECA") and the second reads 4, 2 ("DB"), giving
  ''' "ECADB". For "ABCD" the result is "DBCA". Empty input returns "".
  ''' </summary>
  Private Shared Function ScrambleString(ByVal StringToReverse As String) As String
    Dim sReversed As String
    Dim ctr As Integer
    Dim length As Integer

    sReversed = ""

    length = StringToReverse.Length
    ctr = length

    Do Until ctr < 1
      sReversed = sReversed & Mid(StringToReverse, ctr, 1)
      ctr = ctr - 2
    Loop

    ' Starting one position left of the end picks up exactly the characters the first loop
    ' skipped, so each character appears once in the result.
    ctr = length - 1

    ' Continue the reverse process
    Do Until ctr < 1
      sReversed = sReversed & Mid(StringToReverse, ctr, 1)
      ctr = ctr - 2
    Loop

    Return sReversed
  End Function

  ''' <summary>
  ''' Restores a string scrambled by ScrambleString
  ''' </summary>
  Private Shared Function UnscrambleString(ByVal ScrambledString As String) As String
    Dim ResultString As String
    Dim half As Integer
    Dim nCount As Integer
    Dim odd As Integer

    ResultString = ""

    ' The parity of the length tells which half holds the original last character, mirroring which
    ' loop in ScrambleString took it.
    odd = ScrambledString.Length Mod 2
    half = ScrambledString.Length \ 2

    ' Walks nCount down to 1, reading the first half at nCount and the second half at nCount +
    ' half. Trace for "ECADB": odd is 1 and half is 2. nCount 3 adds "A" then "B", 2 adds "C" then
    ' "D", and 1 adds "E", giving "ABCDE". For "DBCA": nCount 2 adds "A","B" and 1 adds "C","D".
    nCount = half + odd
    Do Until nCount < 1
      If odd = 0 Then
        ResultString += Mid$(ScrambledString, nCount + half, 1)
      End If
      ResultString += Mid$(ScrambledString, nCount, 1)

      ' For odd lengths, nCount 1 reads the lone character of the first loop's output and has no
      ' partner in the second half, so the second read is skipped.
      If odd = 1 And nCount <> 1 Then
        ResultString += Mid$(ScrambledString, nCount + half, 1)
      End If
      nCount -= 1
    Loop

    Return ResultString


  End Function

#End Region

#Region "Methods -  Registry"

  ''' <summary>
  ''' Both registry bases are pointed at BaseValue before the test, so the properties change even
  ''' when the result is False. The result is True only when the machine subkey opens. A missing
  ''' key, or any exception such as denied access, gives False.
  ''' </summary>
  Public Shared Function RegistryBase(ByVal BaseValue As String) As Boolean
    Try
      RegistryBase_App = String.Format("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\{0}", BaseValue)
      RegistryBase_User = String.Format("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\{0}", BaseValue)
      Using rk As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(String.Format("SOFTWARE\Microsoft\{0}", BaseValue))

      Return rk IsNot Nothing
      End Using
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Shared Function GetXPOConn() As String
    ' Builds an XPO connection string from the same local server, login, password and database
    ' name that the ADO.NET local connection string uses.
    Return MSSqlConnectionProvider.GetConnectionString(getLocalSQLServer(), getLocalDBUsername(), getLocalDBPassword(), getLocalDBName())
  End Function

#Region "Methods - Registry - Connection Strings"
  Private Shared Function getNetworkConnectionString(ByVal ConnectTimeout As Integer) As String
    Return String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3};Timeout={4}", getNetworkSQLServer(), getNetworkDBName(), getNetworkDBUsername(), getNetworkDBPassword(), ConnectTimeout)
  End Function
  Private Shared Function getLocalConnectionString() As String
    Return getLocalSQLAuthConnectionString()
  End Function
  Private Shared Function getReportConnectionString() As String
    Return getReportSQLAuthConnectionString()
  End Function

  ''' <summary>
  ''' The connection is returned unopened; the caller opens it. The admin string names no database,
  ''' so statements run in the login's default database until a USE changes it.
  ''' </summary>
  Public Shared Function getAdminCommandForLocalSQLServer() As SqlCommand

    Dim sc As New SqlCommand
    Dim cn As New SqlConnection
    cn.ConnectionString = getAdminConnectionString()

    sc.Connection = cn
    Return sc
  End Function

#End Region

#Region "Methods - Registry  - SQL Server"
  ''' <summary>
  ''' The stored value must be Encrypt output made with hashing. An empty value, or any failure
  ''' reading or decrypting, gives the fixed fallback password instead of an error.
  ''' </summary>
  Private Shared Function getNetworkDBPassword() As String
    Try
      Dim PW As String
      PW = GetRegistryValue("Password")
      If String.IsNullOrEmpty(PW) Then
        PW = "YOUR_DEFAULT_DB_PASSWORD"
      Else
        PW = Decrypt(PW, True)
      End If
      Return PW
    Catch ex As Exception
      Return "YOUR_DEFAULT_DB_PASSWORD"
    End Try
  End Function

  Public Shared Function getLocalDBPassword() As String
    Try

      Dim PW As String = GetRegistryValue("LocalDBPW")

      If String.IsNullOrEmpty(PW) Then
        PW = "YOUR_DEFAULT_DB_PASSWORD"
      Else
        PW = Decrypt(PW, True)
      End If
      Return PW
    Catch ex As Exception
      Return "YOUR_DEFAULT_DB_PASSWORD"
    End Try
  End Function
  ''' <summary>
  ''' Empty or undecryptable values fall back to "sa". This username is decrypted, whereas
  ''' getLocalDBUsername uses LocalDBUN as plain text.
  ''' </summary>
  Public Shared Function getNetworkDBUsername() As String
    Try
      Dim UN As String = GetRegistryValue("NetworkDBUN")

      If String.IsNullOrEmpty(UN) Then
        UN = "sa"
      Else
        UN = Decrypt(UN, True)
      End If
      Return UN
    Catch ex As Exception
      Return "sa"
    End Try
  End Function

#End Region 'Methods - Registry  - SQL Server


  ''' <summary>
  ''' Resolved lazily: the cached field, then the LocalRegistryBase user.config setting, then a
  ''' fixed HKEY_CURRENT_USER path. The result is cached, so later user.config changes are not seen
  ''' until the setter or RegistryBase replaces it.
  ''' </summary>
  Public Shared Property RegistryBase_User() As String
    Get
      If registryBaseUser = "" Then
        registryBaseUser = getUserConfigElementValue("LocalRegistryBase")
      End If

      If registryBaseUser = "" Then
        registryBaseUser = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings\AltaRio"
      End If

      Return registryBaseUser
    End Get
    Set(ByVal value As String)
      registryBaseUser = value
    End Set
  End Property


  ''' <summary>
  ''' Resolved like RegistryBase_User, first from RegistryInstallationLocation and then from a fixed
  ''' HKEY_LOCAL_MACHINE path. GetRegistryValue reads here only when the user-level value is empty.
  ''' </summary>
  Public Shared Property RegistryBase_App() As String
    Get
      If registryBaseApp = "" Then
        registryBaseApp = getUserConfigElementValue("RegistryInstallationLocation")
      End If
      If String.IsNullOrEmpty(registryBaseApp) Then
        registryBaseApp = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\AltaRio"
      End If
      Return registryBaseApp
    End Get
    Set(ByVal value As String)
      registryBaseApp = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the value of a setting in the user.config file.
  ''' </summary>
  ''' <param name="ElementToGet">The setting to return, ie, "InstallationLocation"</param>
  ''' <returns>Value of the setting as string</returns>
  ''' <remarks></remarks>
  Public Shared Function getUserConfigElementValue(ElementToGet As String) As String
    ' Only the element lookup is inside the Try. If the settings section is absent, cs is Nothing
    ' and cs.Settings throws to the caller. A missing element makes Get return Nothing, and the
    ' resulting exception becomes "".
    Dim cs As ClientSettingsSection = CType(ConfigurationManager.GetSection("userSettings/AltaRio.My.MySettings"), ClientSettingsSection)

    Dim settings As SettingElementCollection = cs.Settings
    Try
      Return settings.Get(ElementToGet).Value.ValueXml.InnerText
    Catch ex As Exception
      Return ""
    End Try

  End Function

  Public Shared ReadOnly Property ComputerSyncs As Boolean
    Get
      ' CBool accepts "True"/"False" in any case, and numeric text. A missing value reads as
      ' False, and any other text throws InvalidCastException to the caller.
      Return CBool(GetRegistryValue("ComputerSyncs", "False"))
    End Get
  End Property
  Public Shared ReadOnly Property SyncTransport As String
    Get
      Return GetRegistryValue("UseSecureSync")
    End Get
  End Property
  Public Shared ReadOnly Property LocalDocumentFolder As String
    Get
      Return GetRegistryValue("LocalDocumentFolder")
    End Get
  End Property
  Public Shared ReadOnly Property RemoteDocumentPath As String
    Get
      Return GetRegistryValue("RemoteDocumentPath")
    End Get
  End Property
  Public Shared ReadOnly Property UserFiles As String
    Get
      Return GetRegistryValue("UserFiles")
    End Get
  End Property

  ''' <summary>
  ''' Uses the current RegistryBase_User and RegistryBase_App, so RegistryBase or the property
  ''' setters redirect every single-argument lookup.
  ''' </summary>
  Public Shared Function GetRegistryValue(keyToRetrieve As String) As String
    Return GetRegistryValue(RegistryBase_User, RegistryBase_App, keyToRetrieve)
  End Function

  ''' <summary>
  ''' Gets the value of a registry setting, from the user settings first and then from the LocalMachine
  ''' </summary>
  ''' <param name="keyToRetrieve">Retrieve the setting with this keyName</param>
  ''' <param name="defaultValue">If no setting is found, return this value instead</param>
  Public Shared Function GetRegistryValue(keyToRetrieve As String, defaultValue As String) As String
    Dim s As String
    ' A stored empty string counts as missing, so defaultValue is returned in that case too.
    s = GetRegistryValue(RegistryBase_User, RegistryBase_App, keyToRetrieve)
    If s = "" Then
      Return defaultValue
    Else
      Return s
    End If
  End Function

  ''' <summary>
  ''' Registry.GetValue returns Nothing when the key path does not exist, so ToString throws. The
  ''' empty Catch blocks turn that, and any access failure, into an empty string, so the result is
  ''' never Nothing.
  ''' </summary>
  Public Shared Function GetRegistryValue(registryUserSettings As String, registryBase As String, keyToRetrieve As String) As String

    Dim s As String
    s = String.Empty


    Try
      s = My.Computer.Registry.GetValue(registryUserSettings, keyToRetrieve, "").ToString
    Catch ex As Exception
    End Try
    If s = String.Empty Then
      Try
        s = My.Computer.Registry.GetValue(registryBase, keyToRetrieve, "").ToString

      Catch ex As Exception
      End Try
    End If

    Return s
  End Function

  ''' <summary>
  ''' Set the registry value in LocalMachine
  ''' </summary>
  ''' <param name="keyToSet">Set the setting in this the keyName</param>
  ''' <param name="ValueToSet">Value to set to</param>
  Public Shared Sub SetRegistryValue(keyToSet As String, ValueToSet As String)
    ' Writes through the current registry bases; the four-argument overload decides whether the
    ' value lands at machine or user level.
    SetRegistryValue(RegistryBase_User, RegistryBase_App, keyToSet, ValueToSet)
  End Sub

  Public Shared Sub SetRegistryValue(registryUserSettings As String, registryBase As String, keyToSet As String, valueToSet As String)

    ' The machine value is written only when none exists yet. A write refused for lack of rights
    ' is swallowed and leaves the machine value unchanged.
    If My.Computer.Registry.GetValue(registryBase, keyToSet, "").Equals("") Then
      Try
        My.Computer.Registry.SetValue(registryBase, keyToSet, valueToSet)
      Catch ex As Exception
      End Try
    End If
    ' When the machine value already equals the new value, the user-level copy is deleted so reads
    ' fall through to it. Otherwise the value is stored per user, where GetRegistryValue finds it
    ' first.
    If My.Computer.Registry.GetValue(registryBase, keyToSet, "").Equals(valueToSet) Then
      Dim userKey As RegistryKey = Nothing
      Try
        ' Mid from position 19 drops the 18-character "HKEY_CURRENT_USER\" prefix, leaving the
        ' subkey path that CurrentUser.OpenSubKey expects. This presumes the user base starts with
        ' that prefix, as the fixed default and RegistryBase both do.
        Dim subKeyName As String = Mid(registryUserSettings, 19)
        userKey = My.Computer.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        If userKey IsNot Nothing Then
          ' DeleteValue throws ArgumentException when the value is absent. The Catch ignores it,
          ' since no user-level value is then present anyway.
          userKey.DeleteValue(keyToSet)
        End If
      Catch ex As ArgumentException
      Finally
        If IsNothing(userKey) = False Then
          userKey.Close()
        End If
      End Try
    Else
      Try
        My.Computer.Registry.SetValue(registryUserSettings, keyToSet, valueToSet)
      Catch ex As Exception
      End Try
    End If

  End Sub

#Region "Methods - Registry - Tyro Eftpos"

  ''' <summary>
  ''' The EFTPOS_STORES option is read as a Boolean. An empty option means disabled, which includes
  ''' the "" that getDBOptionValue returns on a database error. Text that CBool cannot convert
  ''' throws.
  ''' </summary>
  Public Shared Function TyroEftposEnabled() As Boolean
    Dim esids As String
    esids = getDBOptionValue("EFTPOS_STORES", "")
    If esids = String.Empty Then
      ' not initialised yet
      Return False
    End If
    Return CBool(esids)
  End Function

  Public Shared Function TyroInstallLocation() As String
    ' An absent key makes GetValue return Nothing, which CStr turns into "", so the caller's empty
    ' check covers both cases.
    Return CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Tyro Payments AMP", "SDK Installation", ""))
  End Function

  ''' <summary>
  ''' Requires the option to be enabled and a file to exist at &lt;install path&gt;\bin\managed dll.
  ''' An empty install path returns False without touching the file system.
  ''' </summary>
  Public Shared Function TyroEftposAvailable() As Boolean

    If TyroEftposEnabled() = False Then Return False
    Dim SDKPath As String
    Dim SDKLibPath As String
    SDKPath = TyroInstallLocation()
    If SDKPath <> "" Then
      SDKLibPath = Path.Combine(Path.Combine(SDKPath, "bin"), "managed dll")
      Return My.Computer.FileSystem.FileExists(SDKLibPath)
    End If
    Return False
  End Function
#End Region

#Region "Methods - Registry - Networking"
  ''' <summary>
  ''' Uses the registry name, or "localhost" when empty. The local server getter and both
  ''' database-name getters follow the same fallback pattern.
  ''' </summary>
  Public Shared Function getNetworkSQLServer() As String
    Dim Server As String
    Server = GetRegistryValue("NetworkSQLServerName")

    If String.IsNullOrEmpty(Server) Then
      Server = "localhost"
    End If
    Return Server
  End Function

  Public Shared Function getLocalSQLServer() As String
    Dim Server As String
    Server = GetRegistryValue("LocalSQLServerName")
    If String.IsNullOrEmpty(Server) Then
      Server = "localhost"
    End If
    Return Server

  End Function


  Public Shared Function getNetworkDBName() As String
    Dim DBName As String
    DBName = GetRegistryValue("NetworkDBName")

    If String.IsNullOrEmpty(DBName) Then
      DBName = "Practice64"
    End If
    Return DBName

  End Function
  Public Shared Function getLocalDBName() As String
    Dim DBName As String
    DBName = GetRegistryValue("LocalDBName")

    If String.IsNullOrEmpty(DBName) Then
      DBName = "Practice64"
    End If
    Return DBName
  End Function
  Public Shared Function getLocalDBUsername() As String
    Try
      Dim UN As String = GetRegistryValue("LocalDBUN")

      If String.IsNullOrEmpty(UN) Then
        UN = "sa"
      End If
      Return UN
    Catch ex As Exception
      Return "sa"
    End Try
  End Function

  ''' <summary>
  ''' Each part has its own fallback, so the string is fully formed even on a machine with no
  ''' settings.
  ''' </summary>
  Private Shared Function getLocalSQLAuthConnectionString() As String
    Return String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3};", getLocalSQLServer(), getLocalDBName(), getLocalDBUsername(), getLocalDBPassword())
  End Function

  Private Shared Function getReportSQLAuthConnectionString() As String
    ' Report connections reuse the local server and database but log in with a fixed login rather
    ' than the registry credentials.
    Return String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3};", getLocalSQLServer(), getLocalDBName(), "YOUR_REPORT_DB_USER", "YOUR_REPORT_DB_PASSWORD")
  End Function

  Private Shared Function getNetworkConnectionString() As String
    Return String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3};", getNetworkSQLServer(), getNetworkDBName(), getNetworkDBUsername(), getNetworkDBPassword())
  End Function

  ''' <summary>
  ''' No Initial Catalog, and a 60-second Timeout. The server comes from LocalSQLServerName, else
  ''' NetworkSQLServerName. If both are empty, Data Source stays blank instead of becoming
  ''' localhost.
  ''' </summary>
  Private Shared Function getAdminConnectionString() As String
    Dim s As String
    s = GetRegistryValue("LocalSQLServerName")
    If String.IsNullOrEmpty(s) Then
      s = GetRegistryValue("NetworkSQLServerName")
    End If
    Return String.Format("Data Source={0};User Id={1};Password={2};Timeout=60", s, "YOUR_ADMIN_DB_USER", "YOUR_DEFAULT_DB_PASSWORD")
  End Function

  ''' <summary>
  ''' Unopened command for restore work. Unlike the admin string, its server falls back to
  ''' "localhost" when the local name is empty.
  ''' </summary>
  Public Shared Function getNetworkDBCommandForRestore() As SqlCommand
    Dim sc As New SqlCommand
    Dim cn As New SqlConnection
    cn.ConnectionString = getRestoreConnectionString()
    sc.Connection = cn
    Return sc
  End Function

  Private Shared Function getRestoreConnectionString() As String
    Dim s As String
    s = GetRegistryValue("LocalSQLServerName")

    If String.IsNullOrEmpty(s) Then
      s = "localhost"
    End If
    Return String.Format("Data Source={0};User Id={1};Password={2};Timeout=60", s, "YOUR_ADMIN_DB_USER", "YOUR_DEFAULT_DB_PASSWORD")
  End Function

#End Region

#Region "Methods - Registry - Modeling"
  ''' <summary>
  ''' CDbl parses with the current culture, so the stored text must use that culture's decimal
  ''' separator. Non-numeric text throws.
  ''' </summary>
  Public Shared Function GetSMSCreditRate() As Double
    Dim s As String
    s = GetRegistryValue("SMSCreditRate")
    If String.IsNullOrEmpty(s) Then
      Return 2.3
    End If
    Return CDbl(s)
  End Function
#End Region

#Region "Methods - Registry - Preferences"

  ''' <summary>
  ''' The default "other", also returned when the query fails, maps to Australia. Only the exact,
  ''' case-sensitive value "ZEALAND" gives New Zealand.
  ''' </summary>
  Public Shared Function GetCountry() As String
    Dim Country As String = getDBOptionValue("COUNTRY", "other")
    If String.IsNullOrEmpty(Country) Then
      Return "Australia"
    End If
    If Country = "other" Then
      Return "Australia"
    End If
    Select Case Country
      Case "ZEALAND"
        Return "New Zealand"
      Case Else
        Return "Australia"
    End Select


  End Function

  ''' <summary>
  ''' The comparison ignores case. GetRegistryValue never returns Nothing, so ToLower always has a
  ''' string to work on.
  ''' </summary>
  Public Shared Function IncludeInactiveClientsInClientList() As Boolean
    Dim includeInactive As String
    includeInactive = GetRegistryValue("ClientListIncludeInactiveClients")
    Return includeInactive.ToLower = "true"
  End Function

#End Region

#End Region 'Methods -  Registry


#Region "Methods - Network  DB Pingers"

  ''' <summary>
  ''' Any exception, whether login, timeout or a missing DBOptions table, gives False. The optional
  ''' timeout flows into the connection string through getNetworkDBCommand(ConnectTimeout).
  ''' </summary>
  Public Shared Function canConnectToNetworkDatabase(Optional ConnectTimeout As Integer = 30) As Boolean
    Using Command As SqlCommand = getNetworkDBCommand(ConnectTimeout)
      Command.CommandText = "Select COUNT(ID) FROM DBOptions"
      Try
        Command.Connection.Open()
        Command.ExecuteNonQuery()
        Return True
      Catch ex As Exception
        Return False
      Finally
        Command.Connection.Close()
      End Try
    End Using
  End Function
#End Region

#Region "Methods - Versions"
  ''' <summary>
  ''' Any failure gives -1, including a NULL that CInt cannot convert. An empty table gives 0,
  ''' because ExecuteScalar returns Nothing and CInt(Nothing) is 0.
  ''' </summary>
  Public Shared Function getNetworkDBVersion() As Integer
    Using Command As SqlCommand = getNetworkDBCommand()
      Try
        Command.CommandType = CommandType.Text
        Command.CommandText = "Select DBVersion FROM DBVersion"
        Command.Connection.Open()
        Return CInt(Command.ExecuteScalar)
      Catch ex As Exception
        Return -1
      Finally
        Command.Connection.Close()
      End Try
    End Using
  End Function
#End Region

#Region "Methods - Network DB Connection"
  ''' <summary>
  ''' Both overloads return an unopened command; the caller owns opening and closing its connection.
  ''' </summary>
  Public Shared Function getNetworkDBCommand() As SqlCommand
    Dim sc As New SqlCommand
    Dim cn As New SqlConnection
    cn.ConnectionString = getNetworkConnectionString()
    sc.Connection = cn
    Return sc
  End Function
  Public Shared Function getNetworkDBCommand(ConnectTimeout As Integer) As SqlCommand
    Dim sc As New SqlCommand
    Dim cn As New SqlConnection
    cn.ConnectionString = getNetworkConnectionString(ConnectTimeout)
    sc.Connection = cn
    Return sc
  End Function
  Public Shared Function getIsNetworkVersion() As Boolean
    Return GetRegistryValue("NetworkVersion").ToLower = "true"
  End Function

  ''' <summary>
  ''' Placeholder order differs from argument order: {0} server, {1} database, {2} login, {3}
  ''' password. For "localhost", "Practice64", "sa" and DBVersionMin 7, the result is "-NW
  ''' -Slocalhost -Usa -p&lt;password&gt; -dPractice64 7". With UpdateScopes, "-scopes" replaces the
  ''' version.
  ''' </summary>
  Public Shared Function getUpdaterArguments(UpdateScopes As Boolean, DBVersionMin As Integer) As String
    If UpdateScopes Then
      Return String.Format("-NW -S{0} -U{2} -p{3} -d{1} -scopes", getLocalSQLServer(), getLocalDBName(), getLocalDBUsername(), getLocalDBPassword())
    End If

    Return String.Format("-NW -S{0} -U{2} -p{3} -d{1} {4}", getLocalSQLServer(), getLocalDBName(), getLocalDBUsername(), getLocalDBPassword(), DBVersionMin)
  End Function

  ''' <summary>
  ''' Forces single-user mode so other sessions cannot block the drop, ensures the login exists,
  ''' then drops the database. Unless DropOnly is set, it recreates the database and makes the login
  ''' db_owner. The login step runs even when DropOnly is True.
  ''' </summary>
  Public Shared Sub DropAndCreateLocalSQLDatabase(Optional DropOnly As Boolean = False)



    Using Command As SqlCommand = getAdminCommandForLocalSQLServer()
      Try
        Dim DBName As String = getLocalDBName()
        Dim DBUser As String = getLocalDBUsername()
        Dim DBPW As String = getLocalDBPassword()
        ' Bracketed identifiers double "]", and quoted literals double "'". So a database named
        ' "A]B" becomes [A]]B], and "O'Hara" becomes 'O''Hara'.
        Dim DBNameId As String = DBName.Replace("]", "]]")
        Dim DBNameText As String = DBName.Replace("'", "''")
        Dim DBUserId As String = DBUser.Replace("]", "]]")
        Dim DBUserText As String = DBUser.Replace("'", "''")
        Dim DBPWText As String = DBPW.Replace("'", "''")

        Command.Connection.Open()
        ' ROLLBACK IMMEDIATE ends other connections' open transactions, so the DROP that follows
        ' is not left waiting on them.
        Command.CommandText = String.Format("IF (EXISTS (SELECT name FROM sys.databases WHERE name = '{0}'))ALTER DATABASE [{1}] SET SINGLE_USER WITH ROLLBACK IMMEDIATE", DBNameText, DBNameId)
        Command.ExecuteNonQuery()
        Command.CommandText = String.Format("IF NOT EXISTS (SELECT name FROM sys.server_principals WHERE name = '{0}') CREATE LOGIN [{1}] WITH PASSWORD = '{2}'", DBUserText, DBUserId, DBPWText)
        Command.ExecuteNonQuery()
        Command.CommandText = String.Format("IF (EXISTS (SELECT name FROM sys.databases WHERE name = '{0}'))DROP DATABASE [{1}]", DBNameText, DBNameId)
        Command.ExecuteNonQuery()

        If Not DropOnly Then
          Command.CommandText = String.Format("CREATE DATABASE [{0}]", DBNameId)
          Command.ExecuteNonQuery()

          Command.CommandText = String.Format(" ALTER DATABASE [{0}] SET COMPATIBILITY_LEVEL = 130", DBNameId)
          Command.ExecuteNonQuery()

          ' USE switches this open connection to the new database, so CREATE USER and the role
          ' grant happen there. This relies on every statement sharing the one connection opened
          ' above.
          Command.CommandText = String.Format("USE [{0}]", DBNameId)
          Command.ExecuteNonQuery()
          Command.CommandText = String.Format("CREATE USER [{0}] FOR LOGIN [{0}]", DBUserId)
          Command.ExecuteNonQuery()
          Command.CommandText = String.Format("exec sp_addrolemember 'db_owner', '{0}'", DBUserText)
          Command.ExecuteNonQuery()
        End If
        ' Busy-waits 5000 iterations on this thread before the Finally closes the connection.
        Threading.Thread.SpinWait(5000)
      Catch ex As Exception
        Throw
      Finally
        Command.Connection.Close()
      End Try
    End Using
  End Sub

#End Region


#Region "Methods - Local DB Connection"


  ''' <summary>
  ''' All local-database helpers go through this, receiving an unopened command on the
  ''' registry-based local connection string.
  ''' </summary>
  Public Shared Function getDBCommand() As IDbCommand
    Return getLocalDBCommand()
  End Function

  ' for the use of conjunction with sql server reporting services
  Public Shared Function getDBReportCommand() As IDbCommand
    Return getReportDBCommand()
  End Function

  Private Shared Function getLocalDBCommand() As IDbCommand
    Dim sc As SqlCommand = New SqlCommand
    Dim cn As IDbConnection = New SqlConnection
    cn.ConnectionString = getLocalConnectionString()
    sc.Connection = cn
    Return sc
  End Function
  Private Shared Function getReportDBCommand() As IDbCommand
    Dim sc As SqlCommand = New SqlCommand
    Dim cn As IDbConnection = New SqlConnection
    cn.ConnectionString = getReportConnectionString()
    sc.Connection = cn
    Return sc
  End Function


#Region "Local Networking"
  Public Shared Function getDocumentStorageLocal() As String
    Dim sAns As String = LocalDocumentFolder
    ' why store this in the registry????
    AppendDocumentFolder(sAns)
    Return sAns

  End Function
  Public Shared Function getDocumentStorageNetwork() As String
    Dim sAns As String = RemoteDocumentPath
    AppendDocumentFolder(sAns)
    Return sAns
  End Function

  ''' <summary>
  ''' "D:\Share" and "D:\Share\" both become "D:\Share\Documents\". "D:\Share\DOCUMENTS\" is left
  ''' alone because the check ignores case. An empty registry value becomes "\Documents\".
  ''' </summary>
  Private Shared Sub AppendDocumentFolder(ByRef sAns As String)
    If sAns.ToLower.EndsWith("\documents\") Then
      Return
    End If
    If sAns.EndsWith("\") Then
      sAns &= "Documents\"
    Else
      sAns &= "\Documents\"
    End If
  End Sub

#End Region
#Region "DBOptions"

  ''' <summary>
  ''' No matching row makes ExecuteScalar return Nothing, so DefaultValue comes back. A NULL value
  ''' makes CStr throw, and the Catch turns that into DefaultValue too, as it does any connection
  ''' failure.
  ''' </summary>
  Public Shared Function getDBOptionValue(OptionToGet As String, Optional DefaultValue As String = "") As String
    Dim Command As IDbCommand = getDBCommand()
    Dim Ans As String
    Command.CommandText = "SELECT OptionValue FROM DBOptions WHERE OptionKey = @OptionKey"
    Dim keyParameter As IDbDataParameter = Command.CreateParameter()
    keyParameter.ParameterName = "@OptionKey"
    keyParameter.Value = If(OptionToGet, String.Empty)
    Command.Parameters.Add(keyParameter)
    Try

      Command.Connection.Open()
      Ans = CStr(Command.ExecuteScalar)

    Catch ex As Exception
      Ans = DefaultValue
    Finally
      Command.Connection.Close()
    End Try
    If IsNothing(Ans) Then
      Ans = DefaultValue
    End If
    Return Ans
  End Function

  ''' <summary>
  ''' Counts rows with the key, then inserts or updates on the same connection. Returns 0 on success
  ''' and -1 on a non-SQL exception. Both parameters are attached up front so whichever statement
  ''' runs finds what it needs.
  ''' </summary>
  Public Shared Function setDBOptionValue(DBOption As String, DBOptionValue As String) As Integer
    Dim Command As IDbCommand
    Command = getDBCommand()

    Dim sql As String
    sql = "SELECT COUNT(OptionValue) FROM DBOptions WHERE OptionKey = @OptionKey"
    Dim keyParameter As IDbDataParameter = Command.CreateParameter()
    keyParameter.ParameterName = "@OptionKey"
    keyParameter.Value = If(DBOption, String.Empty)
    Command.Parameters.Add(keyParameter)
    Dim valueParameter As IDbDataParameter = Command.CreateParameter()
    valueParameter.ParameterName = "@OptionValue"
    valueParameter.Value = If(DBOptionValue, String.Empty)
    Command.Parameters.Add(valueParameter)
    Try
      Command.CommandText = sql
      Command.Connection.Open()
      If CInt(Command.ExecuteScalar) = 0 Then
        ' The INSERT names no columns, so it relies on the table's writable columns being key then
        ' value, in that order.
        sql = "Insert INTO DBOptions Values (@OptionKey, @OptionValue)"
        Command.CommandText = sql
      Else
        sql = "UPDATE DBOptions Set OptionValue = @OptionValue WHERE OptionKey = @OptionKey"
        Command.CommandText = sql
      End If
      Command.ExecuteNonQuery()
      Return 0
    Catch e As SqlException
      'for some reason attempt to insert before update with the same text sometimes causes ambiguous column name message
      sql = "Select * From DBOptions WHERE OptionKey = 'NAME'"
      Command.CommandText = sql
      ' The failed statement may have left the connection closed, so it is reopened before the
      ' fallback queries.
      If Command.Connection.State <> ConnectionState.Open Then
        Command.Connection.Open()
      End If
      '0verrride the update query if count returns zero
      Dim cnt As Integer = CInt(Command.ExecuteScalar) + 1
      sql = String.Format("UPDATE DBOptions Set OptionValue = @OptionValue WHERE OptionKey = @OptionKey AND ID IN (SELECT TOP {0} ID FROM DBOPTIONS)", cnt)
      Command.CommandText = sql
      Command.ExecuteNonQuery()
      Return 0
    Catch ex As Exception
      Return -1
    Finally
      Command.Connection.Close()
    End Try
  End Function
#End Region

#Region "DBTables"
  ''' <summary>
  ''' If APPOINTMENTS_DELETED already exists, SQL Server raises an error, which is rethrown after
  ''' the connection closes.
  ''' </summary>
  Public Shared Sub CreateAppointmentsDeletedTable()
    Using Command As IDbCommand = getDBCommand()
      Try
        Command.CommandText = "CREATE TABLE APPOINTMENTS_DELETED(ID Int not null identity, DATE_DELETED DATETIME, GUID_APPOINTMENT CHAR(36), COMPUTER_NAME NVARCHAR(50))"

        With Command
          .Connection.Open()
          .ExecuteNonQuery()
        End With
      Catch ex As Exception
        Throw
      Finally
        Command.Connection.Close()
      End Try
    End Using
  End Sub

#End Region 'DBTables

#End Region


#Region "ClientID Number"
  Public Shared Function GetNextFormattedClientID() As String
    ' The counter is read, incremented and written back, then read again for formatting, each step
    ' on its own connection. An empty or non-numeric ClientIDCount or ClientIDLength makes CInt
    ' throw, uncaught here.
    setDBOptionValue("ClientIDCount", String.Format("{0}", CInt(getDBOptionValue("ClientIDCount", "")) + 1))

    ' ClientIDPrefix is a format string whose {0} receives the padded number. With prefix "C{0}",
    ' length "5" and count 41: the count becomes 42, the pattern "{0:00000}", and the result
    ' "C00042". Length 0 still gives pattern "0".
    Return String.Format(getDBOptionValue("ClientIDPrefix", ""),
                         String.Format("{0:" & "0".PadLeft(CInt(getDBOptionValue("ClientIDLength", "")), "0"c) & "}",
                                       CInt(getDBOptionValue("ClientIDCount", ""))))
  End Function

  ''' <summary>
  ''' Steps the stored counter back by one; each call goes back one more.
  ''' </summary>
  Public Shared Sub ResetNextClientID()
    setDBOptionValue("ClientIDCount", String.Format("{0}", CInt(getDBOptionValue("ClientIDCount", "")) - 1))
  End Sub
#End Region ' ClientID Number

#Region "ArgusLowerTables"
  Public Shared Function getArgusDBLocation() As String
    Return GetRegistryValue("PodiatryLocalPath")
  End Function

  Public Shared Function getArgusDBPassword() As String
    ' No Try here, so a stored value that is not valid Encrypt output lets the Decrypt exception
    ' reach the caller.
    Return Decrypt(GetRegistryValue("PodiatryPW"), True)
  End Function
  Public Shared Function getArgusDBComputerName() As String
    Return GetRegistryValue("ComputerName")

  End Function

  ''' <summary>
  ''' Maps 1 to 9 onto the matching storedKey field and 10 onto the unscrambled crypto key. Any
  ''' other number, including 0 or a negative, returns "".
  ''' </summary>
  Public Shared Function getK(no As Integer) As String
    getK = ""

    Select Case no
      Case 1
        getK = storedKey1
      Case 2
        getK = storedKey2
      Case 3
        getK = storedKey3
      Case 4
        getK = storedKey4
      Case 5
        getK = storedKey5
      Case 6
        getK = storedKey6
      Case 7
        getK = storedKey7
      Case 8
        getK = storedKey8
      Case 9
        getK = storedKey9
      Case 10
        getK = US(scrambledCryptoKey)
      Case Else
        getK = ""
    End Select
    Return getK

  End Function
#End Region
  ''' <summary>
  ''' The Guid goes into the SQL text in its hyphenated form, inside quotes. Returns
  ''' DateTime.MinValue when no row matches or the date is NULL; connection errors are not caught.
  ''' The Using disposes both command and connection.
  ''' </summary>
  Public Shared Function GetNextAppointmentDate(ClientGUID As Guid) As DateTime
    Using Command As IDbCommand = getDBCommand(), cn As IDbConnection = Command.Connection
      Command.CommandType = CommandType.Text
      Command.CommandText = String.Format("Select NEXT_APPOINTMENT_DATE from Clients WHERE GUID = '{0}'", ClientGUID)

      Command.Connection.Open()


      Dim Answer As Object = Command.ExecuteScalar
      Command.Connection.Close()

      If IsNothing(Answer) OrElse IsDBNull(Answer) Then
        Return DateTime.MinValue
      End If
      Return CDate(Answer)
    End Using
  End Function
  ''' <summary>
  ''' Same lookup as GetNextAppointmentDate, but the "no date" sentinel is the text "NoDate", and a
  ''' found date is formatted with the current culture.
  ''' </summary>
  Public Shared Function GetNextAppointmentDateTime(ClientGUID As Guid) As String
    Using Command As IDbCommand = getDBCommand(), cn As IDbConnection = Command.Connection
      Command.CommandType = CommandType.Text
      Command.CommandText = String.Format("Select NEXT_APPOINTMENT_DATE from Clients WHERE GUID = '{0}'", ClientGUID)
      Command.Connection.Open()
      Dim Answer As Object = Command.ExecuteScalar
      Command.Connection.Close()
      If IsNothing(Answer) OrElse IsDBNull(Answer) Then
        Return "NoDate"
      End If
      Return String.Format("{0}", CDate(Answer))
    End Using
  End Function

#Region "Local - Versions"
  ''' <summary>
  ''' Same rules as getNetworkDBVersion, on the local database: -1 on any failure, 0 for an empty
  ''' table.
  ''' </summary>
  Public Shared Function getLocalDBVersion() As Integer
    Using Command As IDbCommand = getDBCommand()
      Try
        Command.CommandType = CommandType.Text
        Command.CommandText = "Select DBVersion FROM DBVersion"
        Command.Connection.Open()
        Return CInt(Command.ExecuteScalar)
      Catch ex As Exception
        Return -1
      Finally
        Command.Connection.Close()
      End Try
    End Using
  End Function

#End Region

  ''' <summary>
  ''' The admin connection names no database, so DBOptions is read from the login's default
  ''' database. No row makes CStr return Nothing, so the result is just "Login to ". Any failure
  ''' gives "".
  ''' </summary>
  Public Shared Function getInstanceName() As String
    Dim Name As String
    Try
      Using Command As IDbCommand = getAdminCommandForLocalSQLServer(), cn As IDbConnection = Command.Connection
      Command.CommandText = "SELECT OptionValue FROM DBOptions WHERE OptionKey = 'SessionName'"
      Command.Connection.Open()
      Name = CStr(Command.ExecuteScalar)
      Command.Connection.Close()
      End Using
      Name = "Login to " & Name
    Catch ex As Exception
      Name = String.Empty
    End Try
    Return Name
  End Function

#Region "Local - Connection"
  ''' <summary>
  ''' Only checks that the query runs; an empty DBVersion table still counts as connected.
  ''' </summary>
  Public Shared Function canConnectToLocalDatabase() As Boolean
    Using Command As IDbCommand = getDBCommand()
      Try
        Command.CommandType = CommandType.Text
        Command.CommandText = "Select DBVersion FROM DBVersion"
        Command.Connection.Open()
        Command.ExecuteScalar()
        Return True
      Catch ex As Exception
        Return False
      Finally
        Command.Connection.Close()
      End Try
    End Using
  End Function
#End Region

#Region "Local - Tables"
  ''' <summary>
  ''' Every delete runs on one connection opened once. A failure stops the sequence there, and
  ''' nothing before it is rolled back, since no transaction is used.
  ''' </summary>
  Public Shared Sub DeleteAppointmentsTable()
    Using Command As IDbCommand = getDBCommand()
      Try
        With Command
          .Connection.Open()

          .CommandText = "DELETE FROM APPOINTMENTS"
          .ExecuteNonQuery()

          .CommandText = "DELETE FROM FOLLOWUP_SESSIONS WHERE FOLLOWUP_TYPE = 'Appointment' "
          .ExecuteNonQuery()
          ' CREATE_DATE is compared with today's date as yyyy-MM-dd, so booking rows created at
          ' any time today are kept.
          .CommandText = String.Format("DELETE FROM ENCOUNTER_WORKOUT WHERE WORKOUT_GROUP = 'Booking' AND CREATE_DATE < '{0}'",
                                       Format(Now, "yyyy-MM-dd"))
          .ExecuteNonQuery()

        End With
        ClearTableObjects(Command, "TABLE_01")
        ClearTableObjects(Command, "TABLE_02")
        ClearTableObjects(Command, "TABLE_03")
        ClearTableObjects(Command, "TABLE_04")
        ClearTableObjects(Command, "TABLE_05")
        ClearTableObjects(Command, "TABLE_06")
        ClearTableObjects(Command, "TABLE_07")
        ClearTableObjects(Command, "TABLE_08")
        ClearTableObjects(Command, "TABLE_09")
        ClearTableObjects(Command, "TABLE_10")
        ClearTableObjects(Command, "TABLE_11")
        ClearTableObjects(Command, "TABLE_12")
        ClearTableObjects(Command, "TABLE_13")
        ClearTableObjects(Command, "TABLE_14")
      Catch ex As Exception
        Throw
      Finally
        If Command.Connection.State = ConnectionState.Open Then
          Command.Connection.Close()
        End If
      End Try
    End Using

  End Sub

  ''' <summary>
  ''' Needs an already open connection and overwrites the shared command's CommandText each time. It
  ''' sends twelve batches per table, with two more first for TABLE_14, so DeleteAppointmentsTable
  ''' issues 13 × 12 + 14 = 170 batches.
  ''' </summary>
  Private Shared Sub ClearTableObjects(ByVal Command As IDbCommand, ByVal TableName As String)
    With Command
      If TableName = "TABLE_14" Then
        .CommandText = "/* TABLE_14 statement 1 */"
        .ExecuteNonQuery()
        .CommandText = "/* TABLE_14 statement 2 */"
        .ExecuteNonQuery()
      End If
      .CommandText = String.Format("/* statement 1 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 2 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 3 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 4 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 5 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 6 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 7 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 8 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 9 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 10 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 11 for {0} */", TableName)
      .ExecuteNonQuery()
      .CommandText = String.Format("/* statement 12 for {0} */", TableName)
      .ExecuteNonQuery()
    End With
  End Sub
#End Region

#Region "Local - Reset - Layouts"
  Public Shared Sub ResetLayouts(UserFileLocation As String, UserID As Integer)
    Try
      ' Removes the user's layout tree under HKEY_CURRENT_USER. An absent key throws, which is
      ' ignored.
      My.Computer.Registry.CurrentUser.DeleteSubKeyTree("PracticeUserRoot")
    Catch ex As Exception
    End Try

    ' For "C:\Files" and user 3, the files checked are "C:\Files_3\PracticeSQL_0.xml" and
    ' "C:\Files_3\PracticeSQL_1.xml". Missing files are skipped.
    Dim layoutBase As String = String.Format("{0}_{1}", UserFileLocation, UserID)
    Dim layoutFile As String = Path.Combine(layoutBase, "PracticeSQL_0.xml")

    If My.Computer.FileSystem.FileExists(layoutFile) Then
      My.Computer.FileSystem.DeleteFile(layoutFile)
    End If
    layoutFile = Path.Combine(layoutBase, "PracticeSQL_1.xml")
    If My.Computer.FileSystem.FileExists(layoutFile) Then
      My.Computer.FileSystem.DeleteFile(layoutFile)
    End If
  End Sub

#End Region


#Region "UserConfigHandlers"
  ''' <summary>
  ''' Look at then user.config file to determine the id number for this computer
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>This is only accurate after the installation has ran once and the User.Config file correctly filled in.</remarks>
  Public Shared Function GetUserID() As Integer
    Dim settings As SettingElement
    ' A missing LocalUserID element gives 1. Empty or non-numeric text makes CInt throw, and a
    ' missing section throws on cs.Settings.
    Dim cs As ClientSettingsSection = CType(ConfigurationManager.GetSection("userSettings/AltaRio.My.MySettings"), ClientSettingsSection)

    settings = cs.Settings.Get("LocalUserID")
    If IsNothing(settings) Then
      localUserID = 1
    ElseIf IsNothing(settings.Value.ValueXml.InnerText) Then
      localUserID = 1
    Else
      localUserID = CInt(settings.Value.ValueXml.InnerText)
    End If
    Return localUserID
  End Function
#End Region ' UserConfigHandlers

#Region "IncrementID"


#Region "IncrementID - Invoice"
#Region "IncrementInvoiceID"
  ''' <summary>
  ''' Returns the existing maximum InvoiceID, not the one after it. An empty table and a failed
  ''' query both give 1, the same as a real maximum of 1.
  ''' </summary>
  Public Shared Function GetNextInvoiceID() As Integer
    Try
      Return getMaxInvoiceID()
    Catch
      Return 1
    End Try
  End Function


  Private Shared Function getMaxInvoiceID() As Integer
    ' A short-lived UnitOfWork runs the raw SQL on XpoDefault.DataLayer, which must already be
    ' configured. MAX over no rows is NULL, which fails IsNumeric and gives 1.
    Using uo As New UnitOfWork(XpoDefault.DataLayer)
    Dim answer As Object
    answer = uo.ExecuteScalar("Select MAX(InvoiceID) FROM Invoice")
    If IsNumeric(answer) Then
      Return CInt(answer)
    Else
      Return 1
    End If
    End Using
  End Function

#End Region ' IncrementInvoiceID
#Region "IncrementPaymentID"
  ''' <summary>
  ''' Same pattern for Payment: the existing maximum PaymentID, or 1 for an empty table or an error.
  ''' </summary>
  Public Shared Function GetNextPaymentID() As Integer
    Try
      Return getMaxPaymentID()
    Catch
      Return 1
    End Try
  End Function

  Private Shared Function getMaxPaymentID() As Integer
    Dim answer As Object
    Using uo As New UnitOfWork(XpoDefault.DataLayer)

    answer = uo.ExecuteScalar("Select MAX(PaymentID) FROM Payment")
    If IsNumeric(answer) Then
      Return CInt(answer)
    Else
      Return 1
    End If
    End Using
  End Function


  ''' <summary>
  ''' Highest InvoiceID among rows with this LOCATIONID. Gives 1 when the location has none or the
  ''' query fails.
  ''' </summary>
  Public Shared Function GetNextInvoiceIDByLocationID(LocationID As Integer) As Integer
    Try
      Return getMaxInvoiceIDByLocationID(LocationID)
    Catch
      Return 1
    End Try
  End Function

  Private Shared Function getMaxInvoiceIDByLocationID(ByVal LocationID As Integer) As Integer
    Dim answer As Object
    Using uo As New UnitOfWork(XpoDefault.DataLayer)

    ' LocationID is an Integer, so only digits and an optional minus sign are appended. Location 3
    ' gives "... WHERE LOCATIONID = 3".
    answer = uo.ExecuteScalar("Select MAX(InvoiceID) FROM Invoice WHERE LOCATIONID = " & CStr(LocationID))
    If IsNumeric(answer) Then
      Return CInt(answer)
    Else
      Return 1
    End If
    End Using
  End Function

  Public Shared Function GetNextPaymentIDByLocationID(LocationID As Integer) As Integer
    Try
      Return getMaxPaymentIDByLocationID(LocationID)
    Catch
      Return 1
    End Try
  End Function

  Private Shared Function getMaxPaymentIDByLocationID(ByVal LocationID As Integer) As Integer
    Dim answer As Object
    Using uo As New UnitOfWork(XpoDefault.DataLayer)

    answer = uo.ExecuteScalar("Select MAX(PaymentID) FROM Payment WHERE LOCATIONID = " & CStr(LocationID))
    If IsNumeric(answer) Then
      Return CInt(answer)
    Else
      Return 1
    End If
    End Using
  End Function

#End Region

#End Region ' IncrementID - Invoice
#Region "Refunds"

  ''' <summary>
  ''' Refund lookups follow the invoice and payment rules: the existing maximum, or 1 for an empty
  ''' table or a failure.
  ''' </summary>
  Public Shared Function GetNextRefundID() As Integer
    Try
      Return getMaxRefundID()
    Catch
      Return 1
    End Try
  End Function

  Private Shared Function getMaxRefundID() As Integer
    Dim answer As Object
    Using uo As New UnitOfWork(XpoDefault.DataLayer)
    answer = uo.ExecuteScalar("Select MAX(RefundID) FROM Refund")
    If IsNumeric(answer) Then
      Return CInt(answer)
    Else
      Return 1
    End If
    End Using
  End Function

  Public Shared Function GetNextRefundIDByLocationID(LocationID As Integer) As Integer
    Try
      Return getMaxRefundIDByLocationID(LocationID)
    Catch
      Return 1
    End Try
  End Function

  Private Shared Function getMaxRefundIDByLocationID(LocationID As Integer) As Integer
    Dim answer As Object
    Using uo As New UnitOfWork(XpoDefault.DataLayer)
    answer = uo.ExecuteScalar("Select MAX(RefundID) FROM Refund WHERE LOCATIONID = " & CStr(LocationID))
    If IsNumeric(answer) Then
      Return CInt(answer)
    Else
      Return 1
    End If
    End Using
  End Function
#End Region 'End - IncrementID - Refunds

#End Region 'IncrementID

  ''' <summary>
  ''' Caches the option in the shared field. No row makes CStr return Nothing and ToLower throw,
  ''' which the Catch turns into False. Other text leaves the prior cached value, which starts as
  ''' False.
  ''' </summary>
  Public Shared Function GetInvoiceNumberingPerLocation() As Boolean
    Dim Command As IDbCommand = getDBCommand()
    Try

      Command.CommandText = "SELECT OptionValue FROM DBOptions WHERE OptionKey = 'InvoiceNumberingPerLocation'"
      Command.Connection.Open()
      Dim MulitLoc As String = CStr(Command.ExecuteScalar).ToLower

      If MulitLoc = "false" Then
        invoiceNumberingPerLocation = False
      ElseIf MulitLoc = "true" Then
        invoiceNumberingPerLocation = True
      End If

    Catch ex As Exception
      invoiceNumberingPerLocation = False
    Finally
      Command.Connection.Close()
    End Try
    Return invoiceNumberingPerLocation
  End Function
End Class

End Namespace
