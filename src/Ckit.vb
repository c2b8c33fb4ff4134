''' <summary>
''' The licence commands of the ｺﾚｸｼｮﾝｷｯﾄ menu, 残期間表示 and ライセンス返却, served by the licence module.
''' When the module cannot serve them, each command ends in the licence refusal.
''' </summary>
Module Ckit
    ''' <summary>1 while this add-in holds the ｺﾚｸｼｮﾝｷｯﾄ menu items, else 0.</summary>
    Public g_AddinMenuSW As Integer = 0

    Private Declare Function sReturnLicense Lib "btm64si.dll" (ByRef szProgramID As String) As Boolean

    ''' <summary>残期間表示: the licence module's countdown display of the remaining period.</summary>
    Public Sub Lkcheck()
        CallLicenceModule(Function() MTimeCheck.sShowCountDownDialog(MTimeCheck.PROGRAM_ID, "0"))
    End Sub

    ''' <summary>ライセンス返却: hands the licence back through the licence module.</summary>
    Public Sub Henkyaku()
        CallLicenceModule(Function() sReturnLicense(MTimeCheck.PROGRAM_ID))
    End Sub

    ''' <summary>Shows the licence refusal when the module's call fails or answers False.</summary>
    Private Sub CallLicenceModule(ByVal licenceCall As Func(Of Boolean))
        Try
            If licenceCall() Then
                Exit Sub
            End If
        Catch
        End Try
        MsgBox("ライセンスの取得ができないため実行できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
    End Sub
End Module
