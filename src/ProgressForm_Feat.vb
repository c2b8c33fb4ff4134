' Dialog that renames features of the active part document on a BackgroundWorker, working from a
' dictionary that maps each current feature name to its new name. Shown starts the worker. DoWork
' renames in two passes: first directly, then through a temporary name for any feature whose new
' name was refused. ProgressChanged updates the count label, and RunWorkerCompleted copies the
' outcome into the read-only properties and closes the form. The outcome comes back only through
' e.Result, so Result, ResultMessage, ErrorDic and ErrorStrList stay unset until the worker has
' completed.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorksTools.File
Imports SolidWorksTools
Imports System.IO
Imports System.ComponentModel

Public Class ProgressForm_Feat
    Private _swApp As SldWorks
    ''' <summary>
    ''' Maps each current feature name to its new name; the order of enumeration is the order of
    ''' renaming, and Count is the total shown.
    ''' </summary>
    Private _TargetRenameDic As Dictionary(Of String, String)
    Private DlgTitle As String
    Public Sub New(ByVal swApp As SldWorks, ByVal TargetRenameDic As Dictionary(Of String, String))
        InitializeComponent()

        _swApp = swApp
        _TargetRenameDic = TargetRenameDic

        DlgTitle = Me.Text

    End Sub

    Private _Result As Boolean
    Public ReadOnly Property Result As Boolean
        Get
            Return _Result
        End Get
    End Property

    Private _ResultMessage As String
    Public ReadOnly Property ResultMessage As String
        Get
            Return _ResultMessage
        End Get
    End Property

    ''' <summary>
    ''' Maps the original feature name to the requested name for each entry that could not be
    ''' renamed.
    ''' </summary>
    Private _ErrorDic As Dictionary(Of String, String)
    Public ReadOnly Property ErrorDic As Dictionary(Of String, String)
        Get
            Return _ErrorDic
        End Get
    End Property
    Private _ErrorStrList As List(Of String)
    Public ReadOnly Property ErrorStrList As List(Of String)
        Get
            Return _ErrorStrList
        End Get
    End Property


    Private Sub ProgressFeat_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.lblCount.Text = "0"
        Me.lblAllCount.Text = _TargetRenameDic.Count.ToString
    End Sub

    Private Sub ProgressFeat_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' The app and dictionary reach DoWork through RunWorkerAsync's argument, and DoWork casts
        ' e.Argument back to exactly this tuple type.
        Dim args As Tuple(Of SldWorks, Dictionary(Of String, String)) = Tuple.Create(Of SldWorks, Dictionary(Of String, String))(_swApp, _TargetRenameDic)

        ' ReportProgress throws InvalidOperationException unless WorkerReportsProgress is set, so
        ' these settings must come before RunWorkerAsync.
        bwRenameFeat.WorkerReportsProgress = True
        bwRenameFeat.WorkerSupportsCancellation = True
        bwRenameFeat.RunWorkerAsync(args)

    End Sub

    Private Sub bwRenameFeat_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwRenameFeat.DoWork

        Dim worker As BackgroundWorker = TryCast(sender, BackgroundWorker)

        'DoWorkのイベントハンドラに渡された値を取得する
        Dim args As Tuple(Of SldWorks, Dictionary(Of String, String)) = TryCast(e.Argument, Tuple(Of SldWorks, Dictionary(Of String, String)))
        Dim swApp As SldWorks = args.Item1
        Dim TargetRenameDic As Dictionary(Of String, String) = args.Item2

        Dim ProcessSuccess As Boolean = False
        Dim ResultMessage As String = ""

        Dim ErrorDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ErrorStrList As New List(Of String)
        Dim swModel As ModelDoc2 = Nothing
        Dim swPart As PartDoc = Nothing
        Dim swFeat As Feature = Nothing
        Dim sTmpName As String = ""
        Dim sPreName As String
        Dim sDate As String = Now.ToString("yyyyMMddHHmmss")
        ' Maps each temporary name to its original (current name, new name) entry for features
        ' parked in the first pass; the second pass walks this dictionary.
        Dim TmpDic As New Dictionary(Of String, KeyValuePair(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Dim i As Integer = -1
        Dim sw = Stopwatch.StartNew()

        Try

            swModel = TryCast(swApp.ActiveDoc, ModelDoc2)
            ' CType throws InvalidCastException when the active document is not a part, and the
            ' outer Catch turns that into a failed run. With no active document, both variables
            ' stay Nothing and every entry fails at FeatureByName instead.
            swPart = CType(swModel, PartDoc)

            '対象フィーチャーの名前を変更

            '以下、変更要/変更先フィーチャー名はモデルツアアイテムでの名前を表す。

            For Each kvp As KeyValuePair(Of String, String) In TargetRenameDic

                i += 1

                ' Progress is reported at most once a second. The value is the number of entries
                ' handled so far minus those parked under temporary names, because parked entries
                ' are counted again in the second pass.
                If (sw.ElapsedMilliseconds >= 1000) Then
                    worker.ReportProgress(i - TmpDic.Count)
                    sw.Restart()
                End If

                Dim sFeatName As String = kvp.Key
                Dim sValue As String = kvp.Value

                Try
                    ' A name with no matching feature leaves swFeat as Nothing, so the Name read
                    ' below throws and the inner Catch reports the entry as not renamable.
                    swFeat = CType(swPart.FeatureByName(sFeatName), Feature)

                    Try
                        sPreName = swFeat.Name
                        '新しい名前を設定
                        swFeat.Name = sValue

                        ' An unchanged name means the new name did not take. The feature is then
                        ' moved to name_timestamp_n, trying n from 1 to 100 until one sticks,
                        ' which frees its old name for later entries. Take a swap A→B and B→A
                        ' where setting B is refused while B exists: A becomes A_timestamp_1, then
                        ' B→A succeeds, and the second pass renames the parked feature to B.
                        If swFeat.Name = sPreName Then

                            For n As Integer = 1 To 100
                                sTmpName = sPreName & "_" & sDate & "_" & n.ToString

                                swFeat.Name = sTmpName

                                If swFeat.Name = sTmpName Then
                                    TmpDic.Add(sTmpName, kvp)
                                    Exit For
                                End If

                            Next

                            ' After 100 failed tries, sTmpName holds the last attempt, which the
                            ' feature does not carry, so the entry counts as an error.
                            If swFeat.Name <> sTmpName Then
                                ErrorDic.Add(sFeatName, sValue)
                                ErrorStrList.Add("フィーチャー" & sFeatName & "の名前が変更できません。")
                                Continue For
                            End If

                        End If

                    Catch ex As Exception
                        ErrorDic.Add(sFeatName, sValue)
                        ErrorStrList.Add("フィーチャー" & sFeatName & "の名前が変更できません。" & Environment.NewLine & ex.Message)
                        Continue For
                    End Try

                Catch ex As Exception
                    ErrorDic.Add(sFeatName, sValue)
                    ErrorStrList.Add("フィーチャー" & sFeatName & "が取得できません。" & Environment.NewLine & ex.Message)
                    Continue For
                Finally
                    If swFeat IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                        swFeat = Nothing
                    End If
                End Try


            Next
            If TmpDic.Count > 0 Then

                ' Rewinds i so that the parked entries are counted again: with 10 entries and 3
                ' parked, i goes from 9 back to 6 and ends at 9 again.
                i = i - TmpDic.Count

                For Each kvp As KeyValuePair(Of String, KeyValuePair(Of String, String)) In TmpDic
                    i += 1

                    If (sw.ElapsedMilliseconds >= 1000) Then
                        worker.ReportProgress(i)
                        sw.Restart()
                    End If

                    Dim sFeatName As String = kvp.Key
                    Dim sValue As String = kvp.Value.Value

                    Try
                        swFeat = TryCast(swPart.FeatureByName(sFeatName), Feature)

                        Try
                            sPreName = swFeat.Name

                            swFeat.Name = sValue

                            ' If the wanted name still does not take, the feature goes back to its
                            ' original name rather than keeping the temporary one, and the entry
                            ' counts as an error.
                            If swFeat.Name = sPreName Then

                                If swFeat.Name <> kvp.Value.Key Then
                                    swFeat.Name = kvp.Value.Key
                                End If
                                ' Errors here are keyed by the original feature name, not by the
                                ' temporary one used for lookup.
                                ErrorDic.Add(kvp.Value.Key, kvp.Value.Value)
                                ErrorStrList.Add("フィーチャー" & kvp.Value.Key & "の名前が変更できません。")

                            End If

                        Catch ex As Exception
                            ErrorDic.Add(kvp.Value.Key, kvp.Value.Value)
                            ErrorStrList.Add("フィーチャー" & sFeatName & "の名前が変更できません。" & Environment.NewLine & ex.Message)
                            Continue For
                        End Try

                    Catch ex As Exception
                        ErrorDic.Add(kvp.Value.Key, kvp.Value.Value)
                        ErrorStrList.Add("フィーチャー" & sFeatName & "が取得できません。" & Environment.NewLine & ex.Message)
                        Continue For
                    Finally
                        If swFeat IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                            swFeat = Nothing
                        End If
                    End Try
                Next
            End If

            ' This line is reached even when some entries failed, since those failures show only
            ' in ErrorDic and ErrorStrList; ProcessSuccess stays False only when an exception
            ' escapes the loops.
            ProcessSuccess = True

            ResultMessage = "フィーチャー名の変更が終了しました。"

        Catch ex As Exception
            ErrorStrList.Add("フィーチャー名の変更処理中に例外" & Environment.NewLine & ex.Message)
            ProcessSuccess = False

            ResultMessage = "フィーチャー名の変更処理中に例外" & Environment.NewLine & ex.Message

        Finally
            sw.Stop()
            ' swPart is the same COM object as swModel, cast to PartDoc, so only swModel is
            ' released.
            swPart = Nothing
            If swModel IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If


            ' Set in Finally so that RunWorkerCompleted always receives the tuple, even after the
            ' outer Catch; its item order must match the cast there.
            e.Result = Tuple.Create(Of Boolean, String, Dictionary(Of String, String), List(Of String))(ProcessSuccess, ResultMessage, ErrorDic, ErrorStrList)

        End Try

    End Sub

    Private Sub bwRenameFeat_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwRenameFeat.ProgressChanged
        'ProgressChangedのイベントハンドラからプログレスバーに値を設定する
        Me.lblCount.Text = e.ProgressPercentage.ToString

    End Sub

    Private Sub bwRenameFeat_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRenameFeat.RunWorkerCompleted

        'RunWorkerCompletedのイベントハンドラに渡された戻り値を取得する
        Dim ProcessResult As Tuple(Of Boolean, String, Dictionary(Of String, String), List(Of String)) = TryCast(e.Result, Tuple(Of Boolean, String, Dictionary(Of String, String), List(Of String)))
        Me._Result = ProcessResult.Item1
        Me._ResultMessage = ProcessResult.Item2
        Me._ErrorDic = ProcessResult.Item3
        Me._ErrorStrList = ProcessResult.Item4

        ' Closing only after the outcome is stored lets the caller read the properties once the
        ' form is gone.
        Close()

    End Sub

End Class
