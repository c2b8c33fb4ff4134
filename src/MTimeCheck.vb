' Runs a license check for one program ID through a native library and keeps state between runs in
' a per-user registry key. Value "01" holds the last check time and is rewritten on each exit.
' "02" holds a mode string: "Collection Kit" after both native checks pass and "Colection Kit"
' otherwise. "03" holds when the countdown dialog was last shown. LicCheck runs environment
' initialization, then the regular license check, then the countdown, and stops at the first
' failure.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module MTimeCheck
    Public Const PROGRAM_ID As String = "BTKIT0010100SWCK2010" '固有コードを引数指定して官署市

#Region "Btransform Auth Module Dll"
    Friend Declare Function sShowCountDownDialog Lib "btm64si.dll" (ByRef szProgramID As String, ByRef sMode As String) As Boolean
    Private Declare Function swRegularLicenseCheck2 Lib "btm64si.dll" (ByRef szProgramID As String) As Boolean
    Private Declare Function sEnviromentInitialize Lib "btm64si.dll" (ByRef szProgramID As String, ByRef szTrialOnly As String, ByRef szTarget As String, ByRef szUseDay As String) As Boolean
#End Region


    ''' <summary>
    ''' Fallback for "01" and "03" when they are absent. A fresh key also uses it as the last
    ''' countdown date, so the key's first successful check shows the dialog.
    ''' </summary>
    Public ReadOnly DefautDate As Date = "2010/03/01"

    ''' <summary>ライセンスチェック</summary>
    ''' <param name="isBootSequence">起動時にチェックする場合True</param>
    ''' <returns>処理成功の場合True</returns>
    Public Function LicCheck(ByVal isBootSequence As Boolean) As Boolean
        '一時停止コードの設定
        Try
            Dim regkey As RegistryKey
            Dim TmpDate As String

            Dim LastCheckDate As Date
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If regkey Is Nothing Then
                regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                regkey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                regkey.SetValue("02", "Collection Kit")
                regkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                TmpDate = CStr(DefautDate)
            Else
                Dim VC_BootTime, VC_Mode As String
                VC_BootTime = regkey.GetValue("01", DefautDate)
                VC_Mode = regkey.GetValue("02", "Colection Kit")
                TmpDate = regkey.GetValue("03", DefautDate)
                LastCheckDate = CDate(VC_BootTime)

                Dim diffDate As TimeSpan
                ' Now is formatted and reparsed, which drops fractions of a second; e.g. last
                ' check 10:00:00 and boot at 10:00:20 gives 20 seconds.
                diffDate = (CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))) - (LastCheckDate)
                ' That 20-second case with mode "Colection Kit" fails at once without the native
                ' calls, while 31 seconds or a negative gap proceeds.
                If isBootSequence _
                    AndAlso VC_Mode = "Colection Kit" _
                    AndAlso diffDate.TotalSeconds >= 0 _
                    AndAlso diffDate.TotalSeconds <= 30 Then
                    Return False
                End If
            End If

            Dim CheckResult As Boolean
            CheckResult = sEnviromentInitialize( _
                PROGRAM_ID, _
                "0", _
                "SW2020/SW2021/SW2022", _
                "30")
            If CheckResult = False Then '$% 体験期間の期限が切れている
                '制限事項は発生しない
                regkey.SetValue("02", "Colection Kit") '一時停止の必要が無い
                Return False
            End If

            CheckResult = swRegularLicenseCheck2(PROGRAM_ID)
            If CheckResult = False Then '$$ は通常契約されている製品ではない
                '制限事項は発生しない
                regkey.SetValue("02", "Colection Kit") '一時停止の必要が無い
                Return False
            End If

            '^^   通常使用可能な状態である
            My.Computer.FileSystem.CreateDirectory("c:\Pririmex_SWUtility")
            ' Any spelling other than "Colection Kit" keeps the boot guard above from firing on
            ' the next start.
            regkey.SetValue("02", "Collection Kit")
            If NeedShowCountDown(CDate(TmpDate)) = False Then
                Return True
            End If
            ' Stamped before the dialog so it shows once per day; the dialog's result becomes the
            ' return value.
            regkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            Return sShowCountDownDialog(PROGRAM_ID, "0") '継続ライセンスのカウントダウン表示

        Catch
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)?.SetValue("02", "Colection Kit") '一時停止の必要が発生した
            Return False
        Finally
            ' Runs on every exit path, so the next boot's 30-second window starts here.
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)?.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
        End Try
    End Function

    ''' <summary>最後のチェック日時より一日以上経過している場合True</summary>
    Private Function NeedShowCountDown(ByVal lastCheckdate As Date) As Boolean
        With My.Computer.Clock
            ' Days > 0 is measured from the stored date's midnight: stored yesterday 23:00 with
            ' now 01:00 gives 1 day 1 hour, so True; stored today 08:00 gives 0 days, so False.
            Return (CDate(Format(.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastCheckdate.Date).Days > 0
        End With
    End Function
End Module
