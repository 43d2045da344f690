Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports IxdeRia

''' <summary>
''' The add-in's session settings: the database version gate, HasFramework, the auto-save settings, the session password
''' store and GetUnversionedFilename.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub IsDBCompatible_AcceptsTheCaseDatabaseVersion()
        TestCase.Ready()
        Dim bOK As Boolean
        Assert.Empty(Dialogs.Answer(DialogResult.OK, Sub() bOK = CaseDoc.IsDBCompatible()).Texts)
        Assert.True(bOK)
        Dim sNeeded As String = "", sHas As String = ""
        Assert.True(CaseDoc.IsDBCompatible(sNeeded, sHas))
        Assert.Equal("5.4.2.58", sNeeded)
        Assert.Equal("5.4.2.58", sHas)
    End Sub

    <Fact>
    Public Sub IsDBCompatible_ComparesMajorMinorBuildAndRevisionInTurn()
        TestCase.Ready()
        Dim nChecks As Integer = 0, bOK As Boolean
        Dim oCheck As CaseDoc.CheckConnectionEventHandler = Sub() nChecks += 1
        AddHandler CaseDoc.CheckConnection, oCheck
        Try
            ' Each version row is read as a new session would read it (the version is kept for the session).
            For Each oCase In {("5.4.2.57", False), ("5.4.3.0", True), ("5.3.9.99", False), ("6.0.0.0", True), ("4.9.9.99", False)}
                AddinSession.SetDatabaseVersion(oCase.Item1)
                Dim oDialogs As Dialogs = Dialogs.Answer(DialogResult.OK, Sub() bOK = CaseDoc.IsDBCompatible())
                Assert.Equal(oCase.Item2, bOK)
                ' A failed gate shows one message naming the found version and 5.4.2.58. A passing
                ' gate shows none.
                Assert.Equal(If(bOK, "", "You cannot use this add-in: WARNING: Your database is not compatible with this add-in." & vbNewLine & vbNewLine &
                                "Your database is at version: " & oCase.Item1 & vbNewLine & "It needs to be upgraded to version 5.4.2.58 or later"), oDialogs.Text)
            Next
            ' CheckConnection was raised once for each of the three failing versions and not for
            ' the two passing ones.
            Assert.Equal(3, nChecks)
        Finally
            RemoveHandler CaseDoc.CheckConnection, oCheck
            AddinSession.SetDatabaseVersion("5.4.2.58")
        End Try
    End Sub

    <Fact>
    Public Sub IsDBCompatible_FailsWhenTheVersionCannotBeReadAndReadsItAgainLater()
        TestCase.Ready()
        Dim nChecks As Integer = 0, bOK As Boolean = True
        Dim oCheck As CaseDoc.CheckConnectionEventHandler = Sub() nChecks += 1
        AddHandler CaseDoc.CheckConnection, oCheck
        Try
            ' No database: the data layer's error is shown once, and the gate fails without its own warning.
            AddinSession.NewSession("msDatabaseVersion")
            ' The missing database file makes the data layer report its own error. So exactly one
            ' message appears, and it is not the version warning.
            Dim oDialogs As Dialogs = AddinSession.WithoutDatabase(Function() Dialogs.Answer(DialogResult.OK, Sub() bOK = CaseDoc.IsDBCompatible()))
            Assert.False(bOK)
            Assert.Single(oDialogs.Texts)
            Assert.Contains(": 1 - ", oDialogs.Text)
            Assert.Equal(1, nChecks)
            ' No version row: the gate fails quietly.
            TestCase.Run("DELETE FROM [dbo].[DatabaseVersion]")
            bOK = True
            ' With the table empty the gate fails with no message and does not raise
            ' CheckConnection again, so nChecks stays 1.
            Assert.Empty(Dialogs.Answer(DialogResult.OK, Sub() bOK = CaseDoc.IsDBCompatible()).Texts)
            Assert.False(bOK)
            Assert.Equal(1, nChecks)
        Finally
            RemoveHandler CaseDoc.CheckConnection, oCheck
            ' Restores the one version row the other tests expect, even when an assertion above
            ' fails.
            TestCase.Run("DELETE FROM [dbo].[DatabaseVersion]", "INSERT INTO [dbo].[DatabaseVersion] VALUES (5, 4, 2, 58)")
        End Try
        ' Neither failure was kept for the session.
        Assert.True(CaseDoc.IsDBCompatible())
    End Sub

    <Fact>
    Public Sub HasFramework_IsOnWithTheFrameworkKeyAndSetting()
        TestCase.Ready()
        ' HasFramework needs both the registry key and a Framework setting of 'Y'. The row is
        ' deleted in Finally so that other tests see no setting.
        TestCase.Run("INSERT INTO [dbo].[Settings] ([KeyName], [KeyValue]) VALUES ('Framework', 'Y')")
        Try
            AddinSession.WithFrameworkKey(True, Sub()
                ' Resets the cached flag to -1 inside the action, after the key has been created,
                ' so the next read looks at both sources again.
                AddinSession.NewSession("mnHasFramework")
                Assert.True(CaseDoc.HasFramework)
            End Sub)
        Finally
            TestCase.Run("DELETE FROM [dbo].[Settings] WHERE [KeyName] = 'Framework'")
        End Try
    End Sub

    <Fact>
    Public Sub HasFramework_KeepsAMissingKeyForTheSessionButNotADatabaseFailure()
        TestCase.Ready()
        TestCase.Run("INSERT INTO [dbo].[Settings] ([KeyName], [KeyValue]) VALUES ('Framework', 'Y')")
        Try
            ' No key: off, and still off for the session once the key is there.
            AddinSession.WithFrameworkKey(False, Sub()
                AddinSession.NewSession("mnHasFramework")
                Assert.False(CaseDoc.HasFramework)
                ' Creating the key after the first read changes nothing, because the off value
                ' read without a key stays cached.
                Registry.CurrentUser.CreateSubKey(AddinSession.FrameworkKey).Dispose()
                Assert.False(CaseDoc.HasFramework)
            End Sub)
            ' No database: off for now, and asked again on the next read.
            AddinSession.WithFrameworkKey(True, Sub()
                AddinSession.NewSession("mnHasFramework")
                ' A database failure gives off but leaves the cache unset, so the next read, with
                ' the database back, gives on.
                Assert.False(AddinSession.WithoutDatabase(Function() CaseDoc.HasFramework))
                Assert.True(CaseDoc.HasFramework)
            End Sub)
        Finally
            TestCase.Run("DELETE FROM [dbo].[Settings] WHERE [KeyName] = 'Framework'")
        End Try
    End Sub

    <Fact>
    Public Sub AutoSaveSettings_AreStoredAndTellTheHost()
        AddinSession.WithFrameworkKey(True, Sub()
            Dim nChanged As Integer = 0
            Dim oChanged As CaseDoc.AutoSaveSettingChangedEventHandler = Sub() nChanged += 1
            AddHandler CaseDoc.AutoSaveSettingChanged, oChanged
            Try
                ' With the key present, each assignment raises AutoSaveSettingChanged once and
                ' writes a registry value: the enum's name for the setting and the interval as
                ' text.
                CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.Evlavel
                CaseDoc.AutoSaveInterval = 30
            Finally
                RemoveHandler CaseDoc.AutoSaveSettingChanged, oChanged
            End Try
            Assert.Equal(2, nChanged)
            Assert.Equal("Evlavel", AddinSession.Stored("OfficeAddinAutoSave"))
            Assert.Equal("30", AddinSession.Stored("OfficeAddinAutoSaveInterval"))
            ' Emptying both caches forces a read back from the registry values just written.
            AddinSession.NewSession("mnAutoSave", "mnAutoSaveInterval")
            Assert.Equal(CaseDoc.AutoSaveSettings.Evlavel, CaseDoc.AutoSave)
            Assert.Equal(30, CaseDoc.AutoSaveInterval)
        End Sub)
    End Sub

    <Fact>
    Public Sub AutoSaveSettings_ClampTheIntervalAndFallBackToTheDefaults()
        AddinSession.WithFrameworkKey(True, Sub()
            ' A negative interval reads back as 60, and 1000 is stored as 720, the upper limit.
            CaseDoc.AutoSaveInterval = -3
            Assert.Equal(60, CaseDoc.AutoSaveInterval)
            CaseDoc.AutoSaveInterval = 1000
            Assert.Equal("720", AddinSession.Stored("OfficeAddinAutoSaveInterval"))
            CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.Never
            ' Values that are neither a setting name nor a number are written straight to the key.
            ' After a new session they read back as Standard and 60.
            AddinSession.Store("OfficeAddinAutoSave", "Sometimes")
            AddinSession.Store("OfficeAddinAutoSaveInterval", "soon")
            AddinSession.NewSession("mnAutoSave", "mnAutoSaveInterval")
            Assert.Equal(CaseDoc.AutoSaveSettings.Standard, CaseDoc.AutoSave)
            Assert.Equal(60, CaseDoc.AutoSaveInterval)
        End Sub)
        ' Without the key nothing is stored, but the setting holds for the session and the host is told.
        AddinSession.WithFrameworkKey(False, Sub()
            Dim nChanged As Integer = 0
            Dim oChanged As CaseDoc.AutoSaveSettingChangedEventHandler = Sub() nChanged += 1
            AddHandler CaseDoc.AutoSaveSettingChanged, oChanged
            Try
                ' Without the key the assignment neither creates it nor writes a value. It still
                ' raises the event once and holds for the session, and a new session reads
                ' Standard.
                CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.Never
            Finally
                RemoveHandler CaseDoc.AutoSaveSettingChanged, oChanged
            End Try
            Assert.Equal(1, nChanged)
            Assert.Equal(CaseDoc.AutoSaveSettings.Never, CaseDoc.AutoSave)
            Assert.Null(Registry.CurrentUser.OpenSubKey(AddinSession.FrameworkKey))
            AddinSession.NewSession("mnAutoSave")
            Assert.Equal(CaseDoc.AutoSaveSettings.Standard, CaseDoc.AutoSave)
        End Sub)
    End Sub

    <Fact>
    Public Sub SavePassword_IsFoundAgainForTheSameFile()
        ' A fresh GUID name keeps this file's password apart from earlier runs and from other
        ' tests.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xlsx")
        CaseDoc.SavePassword(sFile, "s3cret")
        Assert.Equal("s3cret", GetPassword(sFile))
    End Sub

    <Fact>
    Public Sub SavePassword_ReplacesTheFilesPasswordAndKeepsFilesApart()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xlsx")
        ' 300 accented characters and a euro sign check that long, non-ASCII passwords come back
        ' unchanged.
        Dim sLong As String = New String("é"c, 300) & "€ 1"
        CaseDoc.SavePassword(sFile, "first")
        ' The second save replaces the first. An unknown file gives an empty string rather than
        ' Nothing.
        CaseDoc.SavePassword(sFile, sLong)
        Assert.Equal(sLong, GetPassword(sFile))
        Assert.Equal("", GetPassword(sFile & "x"))
    End Sub

    <Fact>
    Public Sub Decrypt_ACorruptedCiphertextThrowsInsteadOfGivingEmptyText()
        Dim aCipher As Byte() = Convert.FromBase64String(Encryption.Encrypt("s3cret"))
        ' Flipping one bit of the last ciphertext byte must make Decrypt throw a
        ' CryptographicException or a subtype, which ThrowsAny accepts.
        aCipher(aCipher.Length - 1) = aCipher(aCipher.Length - 1) Xor CByte(1)
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() Encryption.Decrypt(Convert.ToBase64String(aCipher)))
    End Sub

    <Fact>
    Public Sub GetUnversionedFilename_DropsTheVersionAndFolder()
        ' The folder is dropped as well as the _V3 suffix.
        Assert.Equal("Letter.docx", CaseDoc.GetUnversionedFilename(Path.Combine(Path.GetTempPath(), "Letter_V3.docx")))
    End Sub

    <Fact>
    Public Sub GetUnversionedFilename_KeepsNamesWithoutAVersionOfOneOrMore()
        ' Only a final _V followed by a number of 1 or more is removed, and only the last one, so
        ' A_V2_V3 keeps _V2. _V0, _Vx and a bare _V are left as they are, and a name containing a
        ' NUL character gives an empty string.
        For Each oCase In {("A_V2_V3.docx", "A_V2.docx"), ("Letter_V0.docx", "Letter_V0.docx"), ("Letter_Vx.docx", "Letter_Vx.docx"),
                           ("Letter_V.docx", "Letter_V.docx"), ("Letter.docx", "Letter.docx"), ("Bad" & ChrW(0) & ".docx", "")}
            Assert.Equal(oCase.Item2, CaseDoc.GetUnversionedFilename(oCase.Item1))
        Next
    End Sub

    ''' <summary>The add-in's private password look-up (its callers open files in the Office stand-in, which takes no password).</summary>
    Private Shared Function GetPassword(ByVal sFile As String) As String
        ' Reaches the private Shared GetPassword by reflection and calls it with the file name as
        ' its only argument.
        Return CStr(GetType(CaseDoc).GetMethod("GetPassword", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {sFile}))
    End Function
End Class

''' <summary>
''' What a restarted Office would give the add-in: CaseDoc's per-session caches back at their start values, the
''' registry key of the settings present or absent, the database out of reach.
''' </summary>
Friend Module AddinSession
    ''' <summary>
    ''' Per-user registry key that holds the settings. Tests delete and recreate it, so
    ''' WithFrameworkKey saves and restores its values.
    ''' </summary>
    Public Const FrameworkKey As String = "Software\Evlavel\KHFramework"

    Private Function Cache(ByVal sName As String) As FieldInfo
        ' Gives Nothing for an unknown name, so callers must pass names of existing private Shared
        ' fields of CaseDoc.
        Return GetType(CaseDoc).GetField(sName, BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

    ''' <summary>Empties the named caches ("" for text, -1 for numbers), so the next read looks again.</summary>
    Public Sub NewSession(ByVal ParamArray sNames As String())
        For Each sName As String In sNames
            ' The prefix picks the empty value. Names beginning with ms are text fields reset to
            ' "", and all others are numbers reset to -1, so mnAutoSave gets -1.
            Cache(sName).SetValue(Nothing, If(sName.StartsWith("ms"), CObj(""), CObj(-1)))
        Next
    End Sub

    ''' <summary>Sets the version row of the database ("5.4.2.58") and empties the cached version.</summary>
    Public Sub SetDatabaseVersion(ByVal sVersion As String)
        Dim s As String() = sVersion.Split("."c)
        TestCase.Run("UPDATE [dbo].[DatabaseVersion] SET [MajorVersion] = " & s(0) & ", [MinorVersion] = " & s(1) & ", [Build] = " & s(2) & ", [Revision] = " & s(3))
        ' Without this, the cached version would hide the new row.
        NewSession("msDatabaseVersion")
    End Sub

    ''' <summary>Runs the action with EVLAVEL_DATABASE naming a file that cannot be opened.</summary>
    Public Function WithoutDatabase(Of T)(ByVal oAction As Func(Of T)) As T
        Dim sDatabase As String = Environment.GetEnvironmentVariable("EVLAVEL_DATABASE")
        ' Points the variable at a file in a folder that does not exist under the test root. The
        ' old value is restored in Finally even if the action throws.
        Environment.SetEnvironmentVariable("EVLAVEL_DATABASE", Path.Combine(TestCase.Root, "missing", "case.db"))
        Try
            Return oAction()
        Finally
            Environment.SetEnvironmentVariable("EVLAVEL_DATABASE", sDatabase)
        End Try
    End Function

    ''' <summary>A value of the settings key, read through a key of its own (Mono's keys don't see each other's writes).</summary>
    Public Function Stored(ByVal sName As String) As Object
        ' Opens a new read-only key on each call. The key must exist, since a missing key gives
        ' Nothing here.
        Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(FrameworkKey)
            Return oKey.GetValue(sName)
        End Using
    End Function

    Public Sub Store(ByVal sName As String, ByVal oValue As Object)
        ' Opens the existing key for writing, so the key must already exist.
        Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(FrameworkKey, True)
            oKey.SetValue(sName, oValue)
        End Using
    End Sub

    ''' <summary>Runs the action with the settings key made present and empty (or absent), then puts back the key, its
    ''' values and CaseDoc's cached settings as they were.</summary>
    Public Sub WithFrameworkKey(ByVal bPresent As Boolean, ByVal oAction As Action)
        Dim oValues As Dictionary(Of String, Object) = Nothing
        Using oOld As RegistryKey = Registry.CurrentUser.OpenSubKey(FrameworkKey)
            ' Copies every value name and value while the old key is open, so they can be written
            ' back after the key is deleted.
            If oOld IsNot Nothing Then oValues = oOld.GetValueNames().ToDictionary(Function(s) s, Function(s) oOld.GetValue(s))
        End Using
        ' The three cached settings are saved too, since the action changes them and later tests
        ' expect them as before.
        Dim oCaches = {"mnHasFramework", "mnAutoSave", "mnAutoSaveInterval"}.ToDictionary(Function(s) s, Function(s) Cache(s).GetValue(Nothing))
        Try
            ' False lets the delete pass quietly when the key is absent.
            Registry.CurrentUser.DeleteSubKeyTree(FrameworkKey, False)
            If bPresent Then Registry.CurrentUser.CreateSubKey(FrameworkKey).Dispose()
            oAction()
        Finally
            ' The key is rebuilt with the saved values only if it existed before. If it did not,
            ' it stays deleted.
            Registry.CurrentUser.DeleteSubKeyTree(FrameworkKey, False)
            If oValues IsNot Nothing Then
                Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey(FrameworkKey)
                    For Each oValue In oValues
                        oKey.SetValue(oValue.Key, oValue.Value)
                    Next
                End Using
            End If
            For Each oCache In oCaches
                Cache(oCache.Key).SetValue(Nothing, oCache.Value)
            Next
        End Try
    End Sub
End Module
