Imports KHCommonControls

''' <summary>
''' The blob storage settings as the uploader reads them through Globals, over the settings store.
''' </summary>
Public Class BlobStorageSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets a freshly created database and
    ''' console and starts with Globals holding no cached setting.
    ''' </summary>
    Public Sub New()
        Evlavel.InstallDatabaseAndConsole("kh_settings_tests")
        ForgetCachedSettings()
    End Sub

    ''' <summary>As in a new process: Globals has read no setting yet.</summary>
    Private Shared Sub ForgetCachedSettings()
        ' Names starting "mn" are integer caches reset to 0 and the rest are reset to Nothing; a
        ' renamed property makes GetProperty return Nothing, and the SetValue call then throws.
        For Each sCache As String In {"mnUseAzureBlobStorage", "msAzureBlobStorageAccountName", "msAzureBlobStorageAccountKey", "msAzureBlobStorageClientFolder", "msAzureBlobStorageClientVersionsFolder"}
            Dim oCache = GetType(Globals).GetProperty(sCache, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            oCache.SetValue(Nothing, If(sCache.StartsWith("mn"), CObj(0), Nothing))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Evlavel.RemoveConsole()
    End Sub

    <Fact>
    Public Sub StoredSettingsAreReadBack()
        Globals.AzureBlobStorageAccountName = "devstoreaccount1"
        Dim sKey As String = New String("k"c, 210)
        Globals.AzureBlobStorageAccountKey = sKey
        Globals.UseAzureBlobStorage = True

        ' The stored name is encrypted, and the 210-character key does not fit one stored value of
        ' at most 100 characters, so it is kept as a count of 3 and parts whose first is 100 long.
        Dim sStoredName As String = SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName")
        Assert.NotEqual("devstoreaccount1", sStoredName)
        Assert.Equal("devstoreaccount1", KDEncryption.Decrypt(sStoredName))
        Assert.Equal("3", SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT"))
        Assert.Equal(100, SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey0").Length)

        ' Without clearing the caches, the getters would return what the setters cached and the
        ' store would not be read back.
        ForgetCachedSettings()
        Assert.Equal("devstoreaccount1", Globals.AzureBlobStorageAccountName)
        Assert.Equal(sKey, Globals.AzureBlobStorageAccountKey)
        Assert.True(Globals.UseAzureBlobStorage)
    End Sub

    <Fact>
    Public Sub MissingSettingsGiveTheDefaults()
        ' Nothing has been stored in the new database, so each getter falls back to its default.
        Assert.False(Globals.UseAzureBlobStorage)
        Assert.Equal("", Globals.AzureBlobStorageAccountName)
        Assert.Equal("", Globals.AzureBlobStorageAccountKey)
        Assert.Equal("clientdocuments", Globals.AzureBlobStorageClientFolder)
        Assert.Equal("clientdocumentversions", Globals.AzureBlobStorageClientVersionsFolder)
    End Sub
End Class
