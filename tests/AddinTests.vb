Imports Microsoft.Win32

''' <summary>
''' Each test that connects first deletes the add-in's registry key, because a refusal stores a time
''' there that silences later refusal messages.
''' </summary>
Public Class AddinTests
    ''' <summary>
    ''' Recorded messages read caption, bar, text; Unsupported holds only the opening of its
    ''' message, ending in two carriage returns before a revision-specific sentence.
    ''' </summary>
    Private Const Refusal As String = "ＣＡＤ便利ツール|ライセンスの取得ができないため実行できません。"
    Private Const Unsupported As String = "ＣＡＤ便利ツール|現在、使用中のツールはSolidWorks2024対応版です。" & vbCr & vbCr

    ''' <summary>
    ''' Runs ConnectToSW with cookie 7 under Answering, which closes and records each message box;
    ''' messages is ByRef, so callers may pass Nothing and still get the texts back.
    ''' </summary>
    Private Shared Function Connect(ByVal addin As SwAddin, ByVal swApp As SldWorks, ByRef messages As List(Of String)) As Boolean
        Dim result As Boolean = True
        messages = Answering(Sub() result = addin.ConnectToSW(swApp, 7))
        Return result
    End Function

    <Fact>
    Public Sub UnsupportedRevisionIsRefusedWithOneMessageIn30Seconds()
        ClearAddinKey()
        ' Revision 33 gets a sentence naming one release, while other unsupported revisions get
        ' the general sentence checked in the next test.
        Dim swApp As New SldWorks("33.0.0")
        Dim addin As New SwAddin()
        Dim messages As List(Of String) = Nothing

        Assert.False(Connect(addin, swApp, messages))
        Assert.Equal({Unsupported & "SolidWorks2025は、未対応バージョンのため、組込を中止します。"}, messages)
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(AddinKey).GetValue("99"))

        ' A retry about one second later, inside the 30 seconds after the time stored under value
        ' 99, is refused without a message.
        Threading.Thread.Sleep(1100)
        Assert.False(Connect(addin, swApp, messages))
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub OtherUnsupportedRevisionsAndLaterRetriesShowTheGeneralMessage()
        ClearAddinKey()
        Dim messages As List(Of String) = Nothing
        Assert.False(Connect(New SwAddin(), New SldWorks("29.0.0"), messages))
        Assert.Equal({Unsupported & "未対応バージョンのため、組込を中止します。"}, messages)

        ' Backdating the stored time by 31 seconds, written with literal separators so the culture
        ' cannot alter them, puts the next try outside the window, so revision 34 shows one
        ' message again.
        Registry.CurrentUser.OpenSubKey(AddinKey, True).SetValue("99", Format(Now.AddSeconds(-31), "yyyy'/'MM'/'dd HH':'mm':'ss"))
        Assert.False(Connect(New SwAddin(), New SldWorks("34.0.0"), messages))
        Assert.Single(messages)
    End Sub

    <Fact>
    Public Sub SupportedRevisionIsRefusedByTheLicenceCheckAndDisconnectLetsGo()
        ClearAddinKey()
        ' Revision 31 passes the revision check, so the refusal comes silently from the licence
        ' check and adds no menu items.
        Dim swApp As New SldWorks("31.0.0")
        Dim addin As New SwAddin()
        Dim messages As List(Of String) = Nothing

        Assert.False(Connect(addin, swApp, messages))
        Assert.Empty(messages)
        Assert.Equal(0, swApp.Frame().GetSubMenuCount(0, "ﾕｰﾃｨﾘﾃｨ"))
        Assert.Equal(0, swApp.Frame().GetSubMenuCount(0, "ｺﾚｸｼｮﾝｷｯﾄ"))

        ' Disconnecting succeeds and drops the application reference even though connecting
        ' failed.
        Assert.True(addin.DisconnectFromSW())
        Assert.Null(addin.SwApp)
    End Sub

    <Fact>
    Public Sub MenuCommandsShowOnlyTheLicenceRefusal()
        ClearAddinKey()
        Dim swApp As SldWorks = OpenPart("Front Plane|RefPlane", "Sketch1|ProfileFeature|D1")
        Dim addin As New SwAddin()
        Connect(addin, swApp, Nothing)
        ' An unsaved part: past the licence check, SWFtDmRename would ask to save it.
        CType(Part(swApp).FeatureByName("Sketch1"), Feature).Name = "Sketch9"

        For Each command As String In {"SWFtDmRename", "PririmexLkcheck", "PririmexLHenkyaku"}
            Dim name As String = command
            Assert.Equal({Refusal}, Answering(Sub() CallByName(addin, name, CallType.Method)))
        Next
        ' The part still has unsaved changes, so none of the commands saved or altered it before
        ' refusing.
        Assert.True(Part(swApp).GetSaveFlag())
    End Sub

    <Fact>
    Public Sub RegistrationWritesTheAddinKeysAndUnregistrationRemovesThem()
        Dim guid As String = "{" & GetType(SwAddin).GUID.ToString() & "}"
        Dim addinsKey As String = "SOFTWARE\SolidWorks\Addins\" & guid
        Dim startupKey As String = "Software\SolidWorks\AddInsStartup\" & guid

        Assert.Empty(Answering(Sub() SwAddin.RegisterFunction(GetType(SwAddin))))
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(addinsKey)
            Assert.Equal("SolidWorksフィーチャー名/寸法名一括変更ツール", key.GetValue("Description"))
            Assert.Equal("NordaNia", key.GetValue("Title"))
        End Using
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(startupKey)
            Assert.Equal(RegistryValueKind.DWord, key.GetValueKind(""))
            Assert.Equal(1, key.GetValue(""))
        End Using

        Assert.Empty(Answering(Sub() SwAddin.UnregisterFunction(GetType(SwAddin))))
        Assert.Null(Registry.LocalMachine.OpenSubKey(addinsKey))
        Assert.Null(Registry.CurrentUser.OpenSubKey(startupKey))

        ' With the keys already gone, a second unregistration reports one message with an empty
        ' caption.
        Dim messages As List(Of String) = Answering(Sub() SwAddin.UnregisterFunction(GetType(SwAddin)))
        Assert.StartsWith("|There was a problem unregistering this dll: ", Assert.Single(messages))
    End Sub
End Class
