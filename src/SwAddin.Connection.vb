' Registers and loads a SolidWorks add-in as a COM object. The shared register and unregister
' functions write and remove the registry keys SolidWorks reads at startup. ConnectToSW takes the
' application and cookie, checks the application revision and a license, then adds menu items;
' DisconnectFromSW removes those items and releases the application. Menu items name public
' methods of this class, such as SWFtDmRename and the two license handlers below, which SolidWorks
' calls on this instance. A shared flag on Ckit records whether this add-in adds the ｺﾚｸｼｮﾝｷｯﾄ
' items, so connect and disconnect must agree on it.
Option Strict Off
Option Explicit On

Imports System
Imports SolidWorksTools
Imports SolidWorksTools.File
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SldWorks = SolidWorks.Interop.sldworks.SldWorks
Imports System.Runtime.InteropServices

<SwAddinAttribute(Description:="SolidWorksフィーチャー名/寸法名一括変更ツール", Title:="NordaNia", LoadAtStartup:=True)> _
<ComVisible(True)> _
<Guid("fe869ebd-daae-4fd3-9d1d-391953cfffd9")> _
Partial Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    ''' <summary>
    ''' Held WithEvents so that assigning the application in ConnectToSW also binds its events;
    ''' DisconnectFromSW sets it back to Nothing, so SwApp is Nothing outside a connection.
    ''' </summary>
    Private WithEvents iSwApp As SldWorks

    'レジストリキー
    Private regName As String = "33"

    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

    ''' <summary>
    ''' Cookie passed to ConnectToSW; each menu item added here is tied to it so callbacks reach
    ''' this instance.
    ''' </summary>
    Private addinID As Integer

    ''' <summary>
    ''' Runs when the assembly is registered for COM. The HKLM key lists the add-in with the
    ''' description and title from SwAddinAttribute, and the HKCU startup key holds its
    ''' LoadAtStartup value as a DWord.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)

        ' SwAddinAttribute の取得
        Dim attributes() As Object
        Dim SWattr As SwAddinAttribute = Nothing
        attributes = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))
        If attributes.Length > 0 Then
            SWattr = DirectCast(attributes(0), SwAddinAttribute)
        End If

        Dim addinkey, hkcu, hklm As Microsoft.Win32.RegistryKey
        Dim keyname As String
        Try
            hklm = Microsoft.Win32.Registry.LocalMachine
            hkcu = Microsoft.Win32.Registry.CurrentUser

            keyname = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString() & "}"
            ' If the class carries no SwAddinAttribute, SWattr stays Nothing and this key is still
            ' created; the next line then throws the NullReferenceException reported by the first
            ' Catch.
            addinkey = hklm.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, 0)
            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)
            addinkey.Close()

            keyname = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString() & "}"
            addinkey = hkcu.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, SWattr.LoadAtStartup, Microsoft.Win32.RegistryValueKind.DWord)
            addinkey.Close()
        Catch nl As System.NullReferenceException
            Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & nl.Message)
            MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & nl.Message)
        Catch e As System.Exception
            Console.WriteLine("There was a problem registering this dll: " & e.Message)
            MessageBox.Show("There was a problem registering this dll: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' An absent HKLM key is passed over, so the HKCU key is still deleted. DeleteSubKey throws if
    ''' the HKCU key is absent.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)

        Dim hkcu, hklm As Microsoft.Win32.RegistryKey
        Dim keyname As String
        Try
            hklm = Microsoft.Win32.Registry.LocalMachine
            hkcu = Microsoft.Win32.Registry.CurrentUser

            keyname = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString() & "}"
            hklm.DeleteSubKey(keyname, False)

            keyname = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString() & "}"
            hkcu.DeleteSubKey(keyname)
        Catch nl As System.NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & nl.Message)
            MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & nl.Message)
        Catch e As System.Exception
            Console.WriteLine("There was a problem unregistering this dll: " & e.Message)
            MessageBox.Show("There was a problem unregistering this dll: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Called by SolidWorks when the add-in loads, and returning False refuses the load. The
    ''' revision check runs first, then the license check, and menu items are added only after both
    ''' pass, so a refused load adds no menus.
    ''' </summary>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW

        iSwApp = ThisSW

        addinID = Cookie

        'ライセンス確認プロシヂャーで使用
        Dim sStartTime As Date = "2010/03/01"

        ' Makes this object the target of the method names given to AddMenuItem below, so it has
        ' to come before them.
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        Dim Info As String


        Info = iSwApp.RevisionNumber
        Dim iRevNo As Double
        ' The major revision is the first two characters of RevisionNumber; for example "32.1.0"
        ' gives 32, which passes, while 33 or 29 falls outside the 30 to 32 range.
        iRevNo = Val(Left(Info, 2))
        If iRevNo < 30 Or iRevNo > 32 Then


            Dim keyLicT As Microsoft.Win32.RegistryKey
            Dim strsLic, strsMsg As String
            Dim iStartDelay As TimeSpan


            ' ライセンスサーバーが落ちていても、使用できるキー
            Dim keyLic As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If keyLic Is Nothing = False Then
                strsLic = keyLic.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))

                sStartTime = strsLic

                ' Both times are formatted to whole seconds, so the delay is a whole number of
                ' seconds. A value stored 10 seconds ago gives 10, and the load is refused with no
                ' message; a missing value defaults to now, gives 0, and the message is shown.
                iStartDelay = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - sStartTime

                If iStartDelay.TotalSeconds >= 0.5 And iStartDelay.TotalSeconds <= 30 Then
                    keyLic.Close()
                    Return False
                End If
            End If

            ' The message always starts with the supported-version line; revision 33 gets its own
            ' second sentence, and any other revision gets the general one.
            strsMsg = "現在、使用中のツールはSolidWorks2024対応版です。" & vbCr & vbCr

            If iRevNo = 33 Then
                strsMsg &= "SolidWorks2025は、未対応バージョンのため、組込を中止します。"
            Else
                strsMsg &= "未対応バージョンのため、組込を中止します。"
            End If

            MsgBox(strsMsg, vbExclamation, "ＣＡＤ便利ツール")

            ' Records the time of this message in "99", creating the key when it is absent, for
            ' the quiet window checked above.
            If keyLic Is Nothing = False Then
                keyLic.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                keyLic.Close()
            Else
                keyLicT = My.Computer.Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                keyLicT.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                keyLicT.Close()
            End If

            Return False
        End If

        'ライセンスチェック
        If MTimeCheck.LicCheck(True) = False Then
            Return False
        End If


        'アドインコマンドの登録
        iSwApp.AddMenuItem4(swDocumentTypes_e.swDocPART, addinID, "フィーチャー名寸法名一括変更@ﾕｰﾃｨﾘﾃｨ", 0, "SWFtDmRename", "", "フィーチャー名寸法名一括変更", "")

        ' 起動キーに書き込み

        Dim key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)


        Dim Info1 As String
        ' The value is rewritten only when the label and DLL folder differ from what is stored,
        ' for example after the DLL has moved.
        Info1 = key.GetValue(regName, "")
        If Info1 <> "フィーチャー名寸法名一括変更," + My.Application.Info.DirectoryPath + "\NordaNia.dll" Then
            key.SetValue(regName, "フィーチャー名寸法名一括変更," + My.Application.Info.DirectoryPath + "\NordaNia.dll")
        End If

        'コレクションキットメニューを追加する場合は１とする
        Ckit.g_AddinMenuSW = 1

        Dim s As Integer, SubMenuStr As Object
        Dim Swd_Count As Integer
        ' If the ｺﾚｸｼｮﾝｷｯﾄ submenu already holds ライセンス返却, the items are present, and adding them
        ' again is skipped.
        Swd_Count = iSwApp.Frame.GetSubMenuCount(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
        If Swd_Count > 0 Then
            SubMenuStr = iSwApp.Frame.GetSubMenus(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
            For s = 0 To Swd_Count - 1
                If SubMenuStr(s) = "ライセンス返却" Then
                    Ckit.g_AddinMenuSW = 0
                    Exit For
                End If
            Next
        End If

        If Ckit.g_AddinMenuSW = 1 Then


            Dim key2InfoCKIT As String
            key2InfoCKIT = key.GetValue("06", "")

            ' The items are added only when "06" is empty or its folder lacks PririmexSWCKit.dll.
            ' Otherwise the flag is set to 0 and DisconnectFromSW removes nothing.
            If key2InfoCKIT = "" Then
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
            ElseIf Dir(key2InfoCKIT + "\PririmexSWCKit.dll", vbNormal) = "" Then
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
            Else
                Ckit.g_AddinMenuSW = 0
            End If

        End If
        key.Close()

        Return True
    End Function

    ''' <summary>
    ''' Called by SolidWorks on unload. It removes the part-menu item every time, and the ｺﾚｸｼｮﾝｷｯﾄ
    ''' items only while the flag set in ConnectToSW is still 1.
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW

        'アドインコマンドの削除
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocPART, "フィーチャー名寸法名一括変更@ﾕｰﾃｨﾘﾃｨ", "")

        ' DisconnectFromSW repeats the DLL test. If the DLL is present now, the ｺﾚｸｼｮﾝｷｯﾄ items are
        ' left to it, and the COM release and collection below still run.
        If Ckit.g_AddinMenuSW = 1 Then

            Dim key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            Dim key2InfoCKIT As String
            key2InfoCKIT = key.GetValue("06", "")

            If key2InfoCKIT <> "" Then
                If Dir(key2InfoCKIT + "\PririmexSWCKit.dll", vbNormal) <> "" Then
                    Ckit.g_AddinMenuSW = 0
                End If
            End If

            If Ckit.g_AddinMenuSW = 1 Then
                iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", "")
                iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", "")
            End If

        End If

        ''addin リリース処理
        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        iSwApp = Nothing

        'call the garbage collector to clean up any unfinished business
        GC.Collect()
        ' The second collect-and-finalize pass collects objects whose finalizers ran in the first,
        ' so runtime wrappers that still hold SolidWorks references are freed before the add-in
        ' unloads.
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Return True
    End Function

    ' 20130320 ライセンス表示機能追加

    ''' <summary>メニュークリック時に呼ばれるメソッド</summary>
    Public Sub PririmexLkcheck()
        ' Target of the 残期間表示 menu item; the method name must match the callback string passed to
        ' AddMenuItem3, as PririmexLHenkyaku must for ライセンス返却.
        Ckit.Lkcheck()
    End Sub

    ''' <summary>メニュークリック時に呼ばれるメソッド</summary>
    Public Sub PririmexLHenkyaku()
        Ckit.Henkyaku()
    End Sub


End Class
