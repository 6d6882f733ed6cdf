Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs that read and write settings, each under a registry base of the tests' own.</summary>
Public Class SettingsTests
  Private Const Base As String = "ConfigTests"

  ''' <summary>
  ''' xUnit builds a new instance for every test, so this runs before each one: both subkeys are
  ''' dropped (False means no error when absent) and Config is pointed at them again. Each test
  ''' therefore starts with empty registry settings, and tests do not run in parallel, so none of
  ''' them sees another's values in Config's shared bases.
  ''' </summary>
  Public Sub New()
    My.Computer.Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\" & Base, False)
    My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\" & Base, False)
    Config.RegistryBase(Base)
  End Sub

  ''' <summary>
  ''' Registry.SetValue takes a full path that begins with the hive name, as RegistryBase_App holds,
  ''' and creates the key if it is missing.
  ''' </summary>
  Private Shared Sub SetMachineValue(name As String, value As String)
    My.Computer.Registry.SetValue(Config.RegistryBase_App, name, value)
  End Sub

  Private Shared Sub SetUserValue(name As String, value As String)
    My.Computer.Registry.SetValue(Config.RegistryBase_User, name, value)
  End Sub

  <Fact>
  Public Sub EncryptsAndDecryptsWithHashedAndPlainKey()
    ' The flag picks the key, so the same text gives two different ciphertexts, and each decrypts
    ' only with the flag it was made with. The non-ASCII character checks that the text survives
    ' the round trip through bytes.
    Dim hashed As String = Config.Encrypt("secret pässword", True)
    Dim plain As String = Config.Encrypt("secret pässword", False)
    Assert.NotEqual(hashed, plain)
    Assert.Equal("secret pässword", Config.Decrypt(hashed, True))
    Assert.Equal("secret pässword", Config.Decrypt(plain, False))
  End Sub

  <Fact>
  Public Sub ScramblesAndUnscramblesOddAndEvenLengths()
    Assert.Equal("fdbeca", Config.OS("abcdef"))
    Assert.Equal("abcdef", Config.US("fdbeca"))
    Assert.Equal("ecadb", Config.OS("abcde"))
    Assert.Equal("abcde", Config.US(Config.OS("abcde")))
  End Sub

  <Fact>
  Public Sub HandsOutStoredKeysByNumberAndNothingOutOfRange()
    ' Numbers 0 and 11 return "" rather than throwing, so stored keys exist only for numbers
    ' between them.
    Assert.Equal("SMSEmails", Config.getK(2))
    Assert.Equal("SMSMobiles", Config.getK(7))
    Assert.Equal("", Config.getK(0))
    Assert.Equal("", Config.getK(11))
    ' key 10 is the plain key that Encrypt uses
    Using tdes As New TripleDESCryptoServiceProvider With {.Key = Encoding.UTF8.GetBytes(Config.getK(10)), .Mode = CipherMode.ECB}
      ' This rebuilds the plain-key cipher by hand: TripleDES in ECB mode, with the default
      ' padding, keyed by the UTF-8 bytes of key 10. Equal Base64 text proves that Encrypt with
      ' False does exactly this.
      Dim data As Byte() = Encoding.UTF8.GetBytes("message")
      Dim cipher As Byte() = tdes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
      Assert.Equal(Convert.ToBase64String(cipher), Config.Encrypt("message", False))
    End Using
    ' Each of these credential getters must give back a non-empty string.
    For Each credential As String In {Config.getGoogleClientID(), Config.getGoogleClientSecret(), Config.getGoogleRedirectURI(),
                                      Config.getXeroCertificatePassword(), Config.getMessageMediaPassword()}
      Assert.False(String.IsNullOrEmpty(credential))
    Next
  End Sub

  <Fact>
  Public Sub RegistryBaseSetsBothBasesAndSaysWhetherInstalled()
    ' The result is False because the constructor deleted the machine key. Creating that key flips
    ' the result to True. Both base paths carry their full hive prefix.
    Assert.False(Config.RegistryBase(Base))
    Assert.Equal("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\ConfigTests", Config.RegistryBase_App)
    Assert.Equal("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\ConfigTests", Config.RegistryBase_User)
    My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\" & Base).Close()
    Assert.True(Config.RegistryBase(Base))
  End Sub

  <Fact>
  Public Sub ReadsUserSettingsFromTheConfigFile()
    ' "7" comes from the test's own config file. A setting that is not there reads as "", and
    ' GetUserID turns the text into the number.
    Assert.Equal("7", Config.getUserConfigElementValue("LocalUserID"))
    Assert.Equal("", Config.getUserConfigElementValue("NoSuchSetting"))
    Assert.Equal(7, Config.GetUserID())
    ' Clearing both bases makes the next read rebuild them from the name in the config file, here
    ' ConfigTestsFromFile.
    Config.RegistryBase_User = ""
    Config.RegistryBase_App = ""
    Assert.Equal("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\ConfigTestsFromFile", Config.RegistryBase_User)
    Assert.Equal("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\ConfigTestsFromFile", Config.RegistryBase_App)
  End Sub

  <Fact>
  Public Sub UserIDIsOneWithoutTheSetting()
    ' The setting is taken out of the in-memory section that Config reads, so GetUserID falls back
    ' to 1. The Finally puts it back, so later tests still find 7.
    Dim section = CType(ConfigurationManager.GetSection("userSettings/AltaRio.My.MySettings"), ClientSettingsSection)
    Dim setting As SettingElement = section.Settings.Get("LocalUserID")
    section.Settings.Remove(setting)
    Try
      Assert.Equal(1, Config.GetUserID())
    Finally
      section.Settings.Add(setting)
    End Try
  End Sub

  <Fact>
  Public Sub ReadsUserValueFirstThenMachineValueThenDefault()
    ' With nothing stored, the result is "" or the default that was passed in.
    Assert.Equal("", Config.GetRegistryValue("UserFiles"))
    Assert.Equal("fallback", Config.GetRegistryValue("UserFiles", "fallback"))
    ' With only a machine value, that value is returned, and the UserFiles property gives the same
    ' result.
    SetMachineValue("UserFiles", "/machine/files")
    Assert.Equal("/machine/files", Config.UserFiles)
    ' A user value wins over the machine value and over the default.
    SetUserValue("UserFiles", "/user/files")
    Assert.Equal("/user/files", Config.GetRegistryValue("UserFiles", "fallback"))
    ' In this overload, the first base holds nothing under the name, so the value comes from the
    ' second base.
    Assert.Equal("/machine/files", Config.GetRegistryValue("nowhere", Config.RegistryBase_App, "UserFiles"))
    Assert.False(Config.ComputerSyncs)
    ' Stored strings such as "True" become the typed properties, and a value found only under the
    ' user key is still read.
    SetMachineValue("ComputerSyncs", "True")
    SetMachineValue("UseSecureSync", "https")
    SetMachineValue("LocalDocumentFolder", "/local")
    SetUserValue("RemoteDocumentPath", "/remote")
    Assert.True(Config.ComputerSyncs)
    Assert.Equal("https", Config.SyncTransport)
    Assert.Equal("/local", Config.LocalDocumentFolder)
    Assert.Equal("/remote", Config.RemoteDocumentPath)
  End Sub

  <Fact>
  Public Sub WritesMachineValueThenUserOverrideWhichGoesOnceTheyMatch()
    ' The first write, with nothing stored yet, goes to the machine key only.
    Config.SetRegistryValue("SyncServer", "first")
    Assert.Equal("first", My.Computer.Registry.GetValue(Config.RegistryBase_App, "SyncServer", ""))
    Assert.Equal("", My.Computer.Registry.GetValue(Config.RegistryBase_User, "SyncServer", ""))
    ' Writing a different value leaves the machine value alone and stores a user override.
    Config.SetRegistryValue("SyncServer", "second")
    Assert.Equal("first", My.Computer.Registry.GetValue(Config.RegistryBase_App, "SyncServer", ""))
    Assert.Equal("second", Config.GetRegistryValue("SyncServer"))
    ' Writing a value equal to the machine value removes the user override, so reads fall back to
    ' the machine value.
    Config.SetRegistryValue(Config.RegistryBase_User, Config.RegistryBase_App, "SyncServer", "first")
    Assert.Equal("", My.Computer.Registry.GetValue(Config.RegistryBase_User, "SyncServer", ""))
    Assert.Equal("first", Config.GetRegistryValue("SyncServer"))
  End Sub

  <Fact>
  Public Sub DocumentFoldersEndInOneDocumentsFolder()
    ' Example: "C:\Practice" gains "\Documents\". "\\server\share\" already ends in a backslash,
    ' so it gains only "Documents\", with no doubled separator.
    SetMachineValue("LocalDocumentFolder", "C:\Practice")
    SetMachineValue("RemoteDocumentPath", "\\server\share\")
    Assert.Equal("C:\Practice\Documents\", Config.getDocumentStorageLocal())
    Assert.Equal("\\server\share\Documents\", Config.getDocumentStorageNetwork())
    ' The user value wins here, and a path that already ends in a documents folder, in any letter
    ' case, is left as it is.
    SetUserValue("LocalDocumentFolder", "C:\Practice\documents\")
    Assert.Equal("C:\Practice\documents\", Config.getDocumentStorageLocal())
  End Sub

  <Fact>
  Public Sub PreferencesFromTheRegistry()
    ' With nothing stored, the rate is 2.3 and both flags are False. Stored text then overrides
    ' each of them.
    Assert.Equal(2.3, Config.GetSMSCreditRate())
    Assert.False(Config.IncludeInactiveClientsInClientList())
    Assert.False(Config.getIsNetworkVersion())
    SetMachineValue("SMSCreditRate", "1.5")
    SetMachineValue("ClientListIncludeInactiveClients", "True")
    SetMachineValue("NetworkVersion", "True")
    Assert.Equal(1.5, Config.GetSMSCreditRate())
    Assert.True(Config.IncludeInactiveClientsInClientList())
    Assert.True(Config.getIsNetworkVersion())
  End Sub

  <Fact>
  Public Sub ConnectionSettingsDefaultWhenNothingIsStored()
    ' Every connection setting has a built-in default when no value is stored.
    Assert.Equal("localhost", Config.getLocalSQLServer())
    Assert.Equal("localhost", Config.getNetworkSQLServer())
    Assert.Equal("Practice64", Config.getLocalDBName())
    Assert.Equal("Practice64", Config.getNetworkDBName())
    Assert.Equal("sa", Config.getLocalDBUsername())
    Assert.Equal("sa", Config.getNetworkDBUsername())
    Assert.Equal("YOUR_DEFAULT_DB_PASSWORD", Config.getLocalDBPassword())
  End Sub

  <Fact>
  Public Sub ConnectionSettingsWithStoredPasswordsDecrypted()
    ' Passwords are stored after Encrypt with the hashed key, and the getters decrypt them. The
    ' network username is stored encrypted too, and it also comes back as plain text.
    SetMachineValue("LocalSQLServerName", "db1")
    SetMachineValue("LocalDBName", "Clinic")
    SetMachineValue("LocalDBUN", "clinic")
    SetMachineValue("LocalDBPW", Config.Encrypt("pw;1", True))
    SetMachineValue("NetworkDBUN", Config.Encrypt("netuser", True))
    Assert.Equal("pw;1", Config.getLocalDBPassword())
    Assert.Equal("netuser", Config.getNetworkDBUsername())
    ' True ends the arguments with -scopes, and False ends them with the number passed in. The
    ' password goes in raw, semicolon included.
    Assert.Equal("-NW -Sdb1 -Uclinic -ppw;1 -dClinic -scopes", Config.getUpdaterArguments(True, 5))
    Assert.Equal("-NW -Sdb1 -Uclinic -ppw;1 -dClinic 5", Config.getUpdaterArguments(False, 5))
    ' Parsing with SqlConnectionStringBuilder compares each value, so the semicolon in the
    ' password must be quoted properly in the connection string.
    Dim xpo As New SqlConnectionStringBuilder(Config.GetXPOConn())
    Assert.Equal({"db1", "Clinic", "clinic", "pw;1"}, {xpo.DataSource, xpo.InitialCatalog, xpo.UserID, xpo.Password})
  End Sub

  <Fact>
  Public Sub PodiatryDatabaseSettings()
    SetMachineValue("PodiatryLocalPath", "/data/argus")
    ' The stored password is encrypted with the hashed key, and getArgusDBPassword gives it back
    ' decrypted.
    SetMachineValue("PodiatryPW", Config.Encrypt("argus", True))
    SetMachineValue("ComputerName", "FRONTDESK")
    Assert.Equal("/data/argus", Config.getArgusDBLocation())
    Assert.Equal("argus", Config.getArgusDBPassword())
    Assert.Equal("FRONTDESK", Config.getArgusDBComputerName())
  End Sub

  <Fact>
  Public Sub ResetLayoutsDeletesTheUsersLayoutsAndKey()
    ' ResetLayouts works in the folder made of the base path, an underscore and the user number,
    ' here 3.
    Dim userFiles As String = Path.Combine(Path.GetTempPath(), "ConfigTestsLayouts")
    Dim folder As String = userFiles & "_3"
    Directory.CreateDirectory(folder)
    For Each name As String In {"PracticeSQL_0.xml", "PracticeSQL_1.xml", "Other.xml"}
      File.WriteAllText(Path.Combine(folder, name), "<layout />")
    Next
    My.Computer.Registry.CurrentUser.CreateSubKey("PracticeUserRoot\Grid").Close()
    Config.ResetLayouts(userFiles, 3)
    ' Only Other.xml is left, so both PracticeSQL_ layout files were deleted. The whole
    ' PracticeUserRoot key is also gone, along with its Grid subkey.
    Assert.Equal({Path.Combine(folder, "Other.xml")}, Directory.GetFiles(folder))
    Assert.Null(My.Computer.Registry.CurrentUser.OpenSubKey("PracticeUserRoot"))
    Directory.Delete(folder, True)
  End Sub

  <Fact>
  Public Sub DescribesGoogleSyncOptions()
    ' GetDescription gives the display text for each option value.
    Assert.Equal("Appointment Notes", Config.GoogleSyncIncludesMetaData.GetDescription(Config.GoogleSyncIncludes.ApptNotes))
    Assert.Equal("Referral Qty", Config.GoogleSyncIncludesMetaData.GetDescription(Config.GoogleSyncIncludes.ReferralQty))
  End Sub
End Class
