' Renames SolidWorks dimensions on a background worker while the form shows a running count
' against the total, then closes and exposes the outcome through read-only properties. The
' constructor stores the inputs, Load totals the dimensions, and Shown packs the inputs into a
' tuple and starts the worker. DoWork renames the dimensions feature by feature and returns a
' result tuple, which RunWorkerCompleted unpacks into the backing fields before closing the form.
' A target name already present in a feature's name set is reached in two steps: the dimension
' first gets a temporary name, and gets its target only after the feature's other dimensions are
' done. The result properties stay Nothing until the worker has completed.
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class ProgressForm_Dim
    ' メンバ
    Dim _swApp As SldWorks
    ''' <summary>
    ''' Feature name mapped to its parameter keys, each mapped to the new dimension name requested
    ''' for that key.
    ''' </summary>
    Dim _TargetFeatRenameDic As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Feature name mapped to the set of names that a new or temporary dimension name of that
    ''' feature is checked against before renaming.
    ''' </summary>
    Dim _FeatDimNameDic As Dictionary(Of String, HashSet(Of String))
    Dim DlgTitle As String
    Dim _Result As Boolean
    Dim _ResultMessage As String
    ''' <summary>
    ''' Feature name mapped to the failed parameter keys and their intended names; keys compare
    ''' case-insensitively, and a Nothing value means the feature itself could not be processed.
    ''' </summary>
    Dim _ErrorFeatDic As Dictionary(Of String, Dictionary(Of String, String))
    Dim _ErrorStrList As List(Of String)

    Public Sub New(ByVal swApp As SldWorks,
                   ByVal TargetFeatRenameDic As Dictionary(Of String, Dictionary(Of String, String)),
                   ByVal FeatDimNameDic As Dictionary(Of String, HashSet(Of String)))
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        ' メンバ変数にデータを設定
        _swApp = swApp
        ' Both dictionaries are kept by reference, so the worker reads the caller's own instances.
        _TargetFeatRenameDic = TargetFeatRenameDic
        _FeatDimNameDic = FeatDimNameDic
        ' タイトルをメンバに退避
        DlgTitle = Me.Text
    End Sub

    ' プロパティ
    Public ReadOnly Property Result As Boolean
        Get
            Return _Result
        End Get
    End Property

    Public ReadOnly Property ResultMessage As String
        Get
            Return _ResultMessage
        End Get
    End Property

    Public ReadOnly Property ErrorFeatDic As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Return _ErrorFeatDic
        End Get
    End Property

    Public ReadOnly Property ErrorStrList As List(Of String)
        Get
            Return _ErrorStrList
        End Get
    End Property

    ' Formが表示されたときのイベント
    Private Sub ProgressForm_Dim_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' バックグラウンドワーカのコールバックに渡す引数をまとめてタプルにする
        Dim args = Tuple.Create(Of SldWorks, Dictionary(Of String, Dictionary(Of String, String)), Dictionary(Of String, HashSet(Of String)))(_swApp, _TargetFeatRenameDic, _FeatDimNameDic)
        ' 進捗状況を通知するように設定
        bwRenameDim.WorkerReportsProgress = True
        ' キャンセルできるようにする
        bwRenameDim.WorkerSupportsCancellation = True
        ' バックグラウンドで実行開始
        bwRenameDim.RunWorkerAsync(args)
    End Sub

    ' フィーチャー名と寸法名を一括変更するAsThread処理
    Private Sub bwRenameDim_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwRenameDim.DoWork
        Dim bw As System.ComponentModel.BackgroundWorker = TryCast(sender, System.ComponentModel.BackgroundWorker)
        ' The tuple type here must match the Tuple.Create call in the Shown handler exactly;
        ' otherwise TryCast yields Nothing and the next line fails outside any Try.
        Dim args = TryCast(e.Argument, Tuple(Of SldWorks, Dictionary(Of String, Dictionary(Of String, String)), Dictionary(Of String, HashSet(Of String))))
        Dim swApp As SldWorks = args.Item1
        Dim TargetFeatRenameDic As Dictionary(Of String, Dictionary(Of String, String)) = args.Item2
        ' 全フィーチャー名とその寸法名のhashを取得
        Dim FeatDimNameDic As Dictionary(Of String, HashSet(Of String)) = args.Item3
        Dim resultDoBool As Boolean = False
        Dim resultDoMessage As String = ""
        Dim swDim As [Dimension] = Nothing
        Dim swFeat As Feature = Nothing
        Dim swPart As ModelDoc2 = Nothing
        Dim swPartDoc As PartDoc = Nothing
        ' フィーチャー名をキーに寸法の変更を試みて失敗したリストを値とする辞書
        Dim errFeatDimDic As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim FeatDimDic As Dictionary(Of String, String) = Nothing
        Dim errDimDic As Dictionary(Of String, String) = Nothing
        Dim errStrList As New List(Of String)
        Dim vConflictingNames As HashSet(Of String) = Nothing
        Dim oldFeatName As String
        Dim strKey As String
        Dim oldDimName As String = ""
        Dim NewDimName As String
        Dim dummyDimName As String = ""
        ' Taken once per run, so every temporary name in the run carries the same 14-digit stamp
        ' and differs only by its counter, e.g. "D1_<stamp>_1", "D1_<stamp>_2".
        Dim timeStamp As String = Now.ToString("yyyyMMddHHmmss")
        ' Key is the temporary name now on the dimension; value is the original pair of parameter
        ' key and target name, used in the second pass to finish or undo the rename.
        Dim avoidConflictDimKeyValueDic As New Dictionary(Of String, KeyValuePair(Of String, String))(StringComparer.OrdinalIgnoreCase)
        ' Starts at -1 so that it holds a zero-based position once it is first incremented.
        Dim progCount As Integer = -1
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            ' The document that is active when the worker runs is the one changed, not necessarily
            ' the one active when the form was built.
            swPart = TryCast(swApp.ActiveDoc, ModelDoc2)
            swPartDoc = swPart
            ' フィーチャー数分ROOP
            For Each feat In TargetFeatRenameDic
                ' フィーチャーのDimensionを全て取得
                oldFeatName = feat.Key
                FeatDimDic = feat.Value
                ' Hashの取得
                vConflictingNames = FeatDimNameDic(oldFeatName)
                Try
                    ' If no feature has this name, swFeat is Nothing and each of its dimensions
                    ' then fails at the Parameter call, so each is recorded as not obtainable.
                    swFeat = TryCast(swPartDoc.FeatureByName(oldFeatName), Feature)
                    ' 先ずは衝突しないであろう文字列を付けてフィーチャーの寸法名を変更する
                    For Each FeatDimPair In FeatDimDic
                        progCount += 1
                        ' 進捗状況通知
                        If sw.ElapsedMilliseconds >= 1000 Then
                            ' 進捗通知頻度はおよそ1秒置き
                            bw.ReportProgress(progCount - avoidConflictDimKeyValueDic.Count)
                            sw.Restart()
                        End If
                        strKey = FeatDimPair.Key
                        NewDimName = FeatDimPair.Value
                        Try
                            ' A key that is missing or not a Dimension leaves swDim as Nothing;
                            ' reading its name below then throws into the inner Catch, which
                            ' records a rename failure.
                            swDim = TryCast(swFeat.Parameter(strKey), SolidWorks.Interop.sldworks.Dimension)
                            Try
                                oldDimName = swDim.Name
                                ' 重複している名前が存在しない場合は、そのまま名前変更を実行
                                If Not vConflictingNames.Contains(NewDimName) Then
                                    ' Not checked here; the name comparison further down catches a
                                    ' rename that did not take, including a target equal to the
                                    ' current name.
                                    swDim.Name = NewDimName
                                Else
                                    ' Tries up to 100 suffixed names of the form old name, "_",
                                    ' 14-digit timestamp, "_", counter. If all 100 are in the set,
                                    ' or the temporary rename does not take, the name stays
                                    ' unchanged, and the check below records it as an error.
                                    For i As Integer = 1 To 100
                                        ' 元の寸法名に「_日付_連番」を付けた文字列を作る
                                        dummyDimName = oldDimName & "_" & timeStamp & "_" & i.ToString
                                        If Not vConflictingNames.Contains(dummyDimName) Then
                                            ' 一時的に名前を変更する
                                            swDim.Name = dummyDimName
                                            ' 一時的に変更した寸法名をKeyに、変更前の寸法名と変更後の寸法名をValueにする
                                            If swDim.Name = dummyDimName Then avoidConflictDimKeyValueDic.Add(dummyDimName, FeatDimPair)
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' それでもダメならエラーリストに追加
                                ' 名前が変わっていない場合もエラーリストに追加
                                If swDim.Name = oldDimName Then
                                    ' 失敗したらその文字列のkey,value情報をErrorFeatDicに追加
                                    ' 対象のフィーチャーがすでにErrorFeatDicに含まれるものならerrDimDicの要素を追加するだけ
                                    If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then
                                        errDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                        errFeatDimDic.Add(oldFeatName, errDimDic)
                                    End If
                                    errDimDic.Add(strKey, NewDimName)
                                    errStrList.Add("フィーチャー" & oldFeatName & "の寸法" & strKey & "の名前が変更できません。")
                                End If
                            Catch err As Exception
                                ' 失敗したらその文字列のkey,value情報をErrorFeatDicに追加
                                ' 対象のフィーチャーがすでにErrorFeatDicに含まれるものならerrDimDicの要素を追加するだけ
                                If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then
                                    errDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                    errFeatDimDic.Add(oldFeatName, errDimDic)
                                End If
                                errDimDic.Add(strKey, NewDimName)
                                errStrList.Add("フィーチャー" & oldFeatName & "の寸法" & strKey & "の名前が変更できません。" & vbCrLf & err.Message)
                            End Try
                        Catch err As Exception
                            ' 失敗したらその文字列のkey,value情報をErrorFeatDicに追加
                            ' 対象のフィーチャーがすでにErrorFeatDicに含まれるものならerrDimDicの要素を追加するだけ
                            If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then
                                errDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                errFeatDimDic.Add(oldFeatName, errDimDic)
                            End If
                            errDimDic.Add(strKey, NewDimName)
                            errStrList.Add("フィーチャー" & oldFeatName & "の寸法" & strKey & "が取得できません。" & vbCrLf & err.Message)
                        Finally
                            If swDim IsNot Nothing Then
                                ' Each Dimension wrapper is released as soon as it is used, so COM
                                ' references do not pile up over a long loop.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(swDim)
                                swDim = Nothing
                            End If
                        End Try
                    Next FeatDimPair
                    ' 次に変更すべき名前がわかっている寸法名を変更する
                    If avoidConflictDimKeyValueDic.Count > 0 Then
                        ' プログレスバーをその分戻す
                        progCount -= avoidConflictDimKeyValueDic.Count
                        For Each ConflictPair In avoidConflictDimKeyValueDic
                            progCount += 1
                            ' 進捗状況通知
                            If sw.ElapsedMilliseconds >= 1000 Then
                                ' 進捗通知頻度はおよそ1秒置き
                                bw.ReportProgress(progCount)
                                sw.Restart()
                            End If
                            strKey = ConflictPair.Key
                            NewDimName = ConflictPair.Value.Value
                            Try
                                ' The dimension is now looked up by its temporary name, which is
                                ' why that name was recorded only after it had taken effect.
                                swDim = TryCast(swFeat.Parameter(strKey), SolidWorks.Interop.sldworks.Dimension)
                                Try
                                    oldDimName = swDim.Name
                                    ' If the new name is rejected, the dimension is moved back to
                                    ' its parameter key and recorded as an error.
                                    swDim.Name = NewDimName
                                    ' 意図通り変更された？
                                    If swDim.Name = oldDimName Then
                                        ' 変更されていなければ元の寸法名になっているか？
                                        If swDim.Name <> ConflictPair.Value.Key Then
                                            ' 元の寸法名に戻す
                                            swDim.Name = ConflictPair.Value.Key
                                        End If
                                        If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then
                                            errDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                            errFeatDimDic.Add(oldFeatName, errDimDic)
                                        End If
                                        ' The error is keyed by the original parameter key, not
                                        ' the temporary name, so callers can match it against
                                        ' their own input.
                                        errDimDic.Add(ConflictPair.Value.Key, NewDimName)
                                        errStrList.Add("フィーチャー" & oldFeatName & "の寸法" & ConflictPair.Value.Key & "の名前が変更できません。")
                                    End If
                                Catch err As Exception
                                    ' 失敗したらその文字列のkey,value情報をErrorFeatDicに追加
                                    ' 対象のフィーチャーがすでにErrorFeatDicに含まれるものならerrDimDicの要素を追加するだけ
                                    If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then
                                        errDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                        errFeatDimDic.Add(oldFeatName, errDimDic)
                                    End If
                                    errDimDic.Add(ConflictPair.Value.Key, NewDimName)
                                    errStrList.Add("フィーチャー" & oldFeatName & "の寸法" & strKey & "の名前が変更できません。" & vbCrLf & err.Message)
                                End Try
                            Catch err As Exception
                                ' 失敗したらその文字列のkey,value情報をErrorFeatDicに追加
                                ' 対象のフィーチャーがすでにErrorFeatDicに含まれるものならerrDimDicの要素を追加するだけ
                                If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then
                                    errDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                    errFeatDimDic.Add(oldFeatName, errDimDic)
                                End If
                                ' This path adds an entry to the error dictionary but no message,
                                ' so ErrorStrList can hold fewer entries than ErrorFeatDic
                                ' describes.
                                errDimDic.Add(ConflictPair.Value.Key, NewDimName)
                            Finally
                                If swDim IsNot Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(swDim)
                                    swDim = Nothing
                                End If
                            End Try
                        Next ConflictPair
                        ' 一時的な名前の辞書はフィーチャーごとにクリアする
                        avoidConflictDimKeyValueDic.Clear()
                    End If
                Catch err As Exception
                    ' フィーチャーの取得にエラーがある場合
                    If Not errFeatDimDic.TryGetValue(oldFeatName, errDimDic) Then errFeatDimDic.Add(oldFeatName, Nothing)
                    errStrList.Add("フィーチャー" & oldFeatName & "が取得できません。" & vbCrLf & err.Message)
                Finally
                    If swFeat IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                        swFeat = Nothing
                    End If
                End Try
            Next feat
            ' True means the loop ran to the end, even when individual dimensions or features were
            ' recorded as errors; only an exception escaping the loop gives False.
            resultDoBool = True
            resultDoMessage = "寸法名の変更が終了しました。"
        Catch ex As Exception
            errStrList.Add("寸法名の変更処理中に例外発生" & vbCrLf & ex.Message & vbCrLf)
            resultDoBool = False
            resultDoMessage = "寸法名の変更処理中に例外発生" & vbCrLf & ex.Message
        Finally
            swPartDoc = Nothing
            If swPart IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(swPart)
                swPart = Nothing
            End If
            ' Set in Finally so the completion handler receives a result tuple on both the success
            ' and the exception paths.
            e.Result = Tuple.Create(Of Boolean, String, Dictionary(Of String, Dictionary(Of String, String)), List(Of String))(
                                        resultDoBool, resultDoMessage, errFeatDimDic, errStrList)
        End Try
    End Sub

    ' 進捗状況を通知
    Private Sub bwRenameDim_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwRenameDim.ProgressChanged
        ' ラベルに進捗状況を表示する
        lblCount.Text = e.ProgressPercentage.ToString()
    End Sub

    ' スレッドが終了したときのイベント
    Private Sub bwRenameDim_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRenameDim.RunWorkerCompleted
        ' The tuple type must match the one built at the end of DoWork; a mismatch would give
        ' Nothing and fail on the next line.
        Dim result = TryCast(e.Result, Tuple(Of Boolean, String, Dictionary(Of String, Dictionary(Of String, String)), List(Of String)))
        _Result = result.Item1
        _ResultMessage = result.Item2
        _ErrorFeatDic = result.Item3
        ' The properties are filled before Close, so a caller reading them after the form closes
        ' sees the worker's results.
        _ErrorStrList = result.Item4
        ' フォームを閉じる
        Me.Close()
    End Sub

    ''' <summary>
    ''' Load runs before Shown, so the total is on screen before the worker starts; it is the sum of
    ''' the per-feature dimension counts, e.g. 4 and 6 dimensions give 10.
    ''' </summary>
    Private Sub ProgressForm_Dim_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' 初期化
        lblCount.Text = "0"
        ' 寸法の総数を取得
        Dim AllDimCount As Integer = 0
        For Each feat In _TargetFeatRenameDic
            AllDimCount += feat.Value.Count
        Next feat
        lblAllCount.Text = AllDimCount.ToString()
    End Sub
End Class
