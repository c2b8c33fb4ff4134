' Lets the user rename the features and dimensions of the active SolidWorks document through two
' grids, one per tab, where column 0 shows the current name and column 1 takes the new one. When
' the form is first shown, the feature tree is walked once to fill the private name sets, the
' indented feature list and the per-feature dimension list, and those lists stay index-aligned
' with the grid rows. A rename request checks the typed names, hands the accepted mapping and the
' application object to a modal progress dialog, reads back its result and error lists, then
' patches the in-memory sets and lists so later renames and redisplays see the new names. Column 1
' can also be filled from a UTF-8 CSV file, both columns can be saved to one, and rename errors
' are appended to an existing log file.
Imports SolidWorks.Interop.sldworks

Public Class FtDmRenameDialog
    Private swApp As SldWorks
    ''' <summary>
    ''' Caption captured at construction and reused as the title of every message box.
    ''' </summary>
    Private DlgTitle As String
    ''' <summary>
    ''' Target for error logs; writing is skipped when it is Nothing, empty, or names a file that
    ''' does not already exist.
    ''' </summary>
    Private LogFilePath As String

    ''' <summary>
    ''' Feature names in display order; entry i is the name shown in dgvFeat row i, and
    ''' FeatureRename relies on that alignment to map a grid row back to its current name.
    ''' </summary>
    Private ShowFeatList As List(Of String)
    ''' <summary>
    ''' Indent level per feature name (nesting level minus one); only the first level recorded for a
    ''' name is kept. It is built with the default comparer, so lookups here are case-sensitive,
    ''' unlike FeatNameSet.
    ''' </summary>
    Private ShowFeatIndentDic As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Every feature name met in the top-level walk, compared case-insensitively; used to skip
    ''' numbered sub-feature copies and as the pool for the duplicate-name check.
    ''' </summary>
    Private FeatNameSet As HashSet(Of String)
    ''' <summary>
    ''' Element i holds the names found at nesting level i + 1 (level 1 being the top-level walk),
    ''' case-insensitive; CreateShowFeatList uses the deeper entries to decide where a name is
    ''' displayed.
    ''' </summary>
    Private FeatNameSetList As List(Of HashSet(Of String))
    ''' <summary>
    ''' Pairs of (feature name, dimension name), row-aligned with dgvDim; each row is displayed as
    ''' "dimension@feature".
    ''' </summary>
    Private ShowDimList As List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' Dimension names per feature, built alongside ShowDimList so that every feature key in
    ''' ShowDimList has a set here; DimensionRename checks new names only against the set of their
    ''' own feature.
    ''' </summary>
    Private FeatDimNameDic As Dictionary(Of String, HashSet(Of String))


    Public Sub New(ByVal swApp As SldWorks, ByVal LogFilePath As String)
        ' この呼び出しはデザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() を呼び出した後で初期化を追加します。
        Me.swApp = swApp
        Me.DlgTitle = Me.Text
        Me.LogFilePath = LogFilePath

        Me.ShowFeatList = New List(Of String)
        Me.ShowFeatIndentDic = New Dictionary(Of String, Integer)
        Me.FeatNameSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Me.FeatNameSetList = New List(Of HashSet(Of String))
        Me.ShowDimList = New List(Of KeyValuePair(Of String, String))
        Me.FeatDimNameDic = New Dictionary(Of String, HashSet(Of String))
    End Sub

    ''' <summary>
    ''' Sorting is disabled on both grids because the row order must stay aligned with ShowFeatList
    ''' and ShowDimList; a sorted grid would send typed names to the wrong features or dimensions.
    ''' </summary>
    Private Sub FtDmRenameDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        For Each column As DataGridViewColumn In Me.dgvFeat.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each column As DataGridViewColumn In Me.dgvDim.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

    End Sub

    ''' <summary>
    ''' Runs when the form appears: walks the top-level feature list of the active document,
    ''' collects the tree and dimension names, then fills both grids. If any SolidWorks call throws,
    ''' a message is shown and the method returns before any grid is filled, so both lists stay
    ''' empty.
    ''' </summary>
    Private Sub FtDmRenameDialog_Shown( _
                        ByVal sender As System.Object, _
                        ByVal e As System.EventArgs) _
                        Handles MyBase.Shown

        Dim FeatLevelList As New List(Of FeatureDataClass)
        Dim FeatDimNameListPairList As New List(Of KeyValuePair(Of String, List(Of String)))

        Dim swModel As ModelDoc2 = Nothing
        Dim swFeat As Feature = Nothing
        Dim nextFeat As Feature = Nothing

        ' Becomes True at the first top-level feature of type "RefPlane" and stays True; top-level
        ' features before it are recorded in FeatNameSet but never listed or searched for
        ' dimensions.
        Dim refplaneFound As Boolean = False

        Try
            '最上の親フィーチャー取得
            swModel = CType(swApp.ActiveDoc, ModelDoc2)
            swFeat = CType(swModel.FirstFeature, Feature)

            Dim FeatureName As String
            Dim FeatureType As String
            Dim FeatureData As FeatureDataClass = Nothing
            Dim PartDimList As List(Of String) = Nothing
            Do Until swFeat Is Nothing
                FeatureName = swFeat.Name
                FeatureType = swFeat.GetTypeName2

                ' Added before the RefPlane and folder tests, so names of skipped leading features
                ' and of folders still count as existing names in the duplicate check and in the
                ' sub-feature filter of GetFeatureData.
                FeatNameSet.Add(FeatureName)

                If (refplaneFound = False) _
                        AndAlso (FeatureType = "RefPlane") Then
                    refplaneFound = True
                End If

                ' Folder features (type name ending in "Folder") are not listed; for the others
                ' the sub-features are collected recursively starting at level 1, which also fills
                ' FeatNameSetList.
                If (refplaneFound = True) _
                        AndAlso (FeatureType.EndsWith("Folder") = False) Then
                    FeatureData = GetFeatureData(swFeat, 1)
                    FeatLevelList.Add(FeatureData)

                    'フィーチャーの寸法名を取得
                    PartDimList = GetDimensionData(swFeat)
                    ' GetDimensionData returns Nothing when the feature owns no matching
                    ' dimension, so only features with at least one dimension get an entry.
                    If (PartDimList IsNot Nothing) AndAlso (PartDimList.Count > 0) Then
                        FeatDimNameListPairList.Add( _
                                New KeyValuePair(Of String, List(Of String))(FeatureName, PartDimList))
                    End If

                End If

                ' The next feature is fetched before the current COM reference is released,
                ' because it is obtained through the current one.
                nextFeat = swFeat.GetNextFeature
                Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                swFeat = nextFeat
                nextFeat = Nothing
            Loop
        Catch ex As Exception
            MessageBox.Show("例外発生" & vbCrLf & ex.Message, Me.DlgTitle)
            Return
        Finally
            ' Reached with a non-null swFeat only when the loop was left by an exception; a normal
            ' exit ends with swFeat already Nothing.
            If swFeat IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                swFeat = Nothing
            End If

            If swModel IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If
        End Try


        ' Starts at level 1, matching the level given to the top-level features in GetFeatureData.
        Me.CreateShowFeatList(FeatLevelList.ToArray, 1, _
                    Me.ShowFeatList, Me.ShowFeatIndentDic)

        Me.ShowDgvFeatList()

        ' If the same feature name arrives twice, only its first dimension list is used; the
        ' dgvDim row and the ShowDimList entry are appended together so their indices match.
        For Each FeatDimNameListPair As KeyValuePair(Of String, List(Of String)) In FeatDimNameListPairList
            Dim FeatureName As String = FeatDimNameListPair.Key
            If Me.FeatDimNameDic.ContainsKey(FeatureName) = False Then
                Dim FeatDimNameSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each FeatDimName As String In FeatDimNameListPair.Value
                    Me.dgvDim.Rows.Add()
                    Me.ShowDimList.Add( _
                            New KeyValuePair(Of String, String)(FeatureName, FeatDimName))
                    FeatDimNameSet.Add(FeatDimName)
                Next

                Me.FeatDimNameDic.Add(FeatureName, FeatDimNameSet)
            End If
        Next

        ' One row per entry was already added above, so ShowDgvDimList only fills in the text
        ' here.
        Me.ShowDgvDimList()
    End Sub

    ''' <summary>
    ''' Builds the node for one feature and, recursively, its sub-features, recording the feature's
    ''' name in the set for its 1-based Level in FeatNameSetList. Level n is stored at index n - 1
    ''' and a new set is appended the first time a deeper level is reached; because recursion goes
    ''' down one level at a time, the list never skips an index.
    ''' </summary>
    Private Function GetFeatureData( _
                ByVal swFeat As Feature, _
                ByVal Level As Integer _
                ) As FeatureDataClass

        Dim FeatureName As String = swFeat.Name
        Dim FeatData As New FeatureDataClass(FeatureName)
        Dim LevelFeatNameSet As HashSet(Of String) = Nothing
        If Me.FeatNameSetList.Count >= Level Then
            LevelFeatNameSet = Me.FeatNameSetList(Level - 1)
        Else
            LevelFeatNameSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Me.FeatNameSetList.Add(LevelFeatNameSet)
        End If

        LevelFeatNameSet.Add(FeatureName)

        Dim swSubFeat As Feature = Nothing
        Dim nextswSubFeat As Feature = Nothing
        Dim SubFeatureData As FeatureDataClass = Nothing
        Dim SubFeatureName As String
        Dim SubFeatureType As String
        ' Sub-features are visited in order; the Finally block fetches the next one and releases
        ' the current reference, and it also runs on Continue Do, so skipping a sub-feature never
        ' stalls the loop.
        swSubFeat = CType(swFeat.GetFirstSubFeature, Feature)
        Do Until swSubFeat Is Nothing
            SubFeatureName = swSubFeat.Name
            SubFeatureType = swSubFeat.GetTypeName2

            Try
                ' Folders are skipped together with everything beneath them.
                If SubFeatureType.EndsWith("Folder") Then
                    Continue Do
                End If

                ' Skips a numbered copy of a known feature: a name not yet in FeatNameSet that
                ' ends in "<digits>" and whose text before the last "<" is in FeatNameSet. For
                ' example "Cut<2>" is dropped once "Cut" has been met. FeatNameSet only holds the
                ' top-level names walked so far, so the outcome depends on the order of the
                ' top-level features.
                If (Me.FeatNameSet.Contains(SubFeatureName) = False) _
                        AndAlso (SubFeatureName.Contains("<")) _
                        AndAlso (SubFeatureName.EndsWith(">")) _
                        AndAlso (System.Text.RegularExpressions.Regex.IsMatch(SubFeatureName, "<\d+>$")) Then
                    Dim OriginalFeatName As String = SubFeatureName.Substring(0, SubFeatureName.LastIndexOf("<"c))
                    If Me.FeatNameSet.Contains(OriginalFeatName) Then
                        Continue Do
                    End If
                End If
                ' Level + 1 keeps the recursion depth in step with the index used in
                ' FeatNameSetList.
                SubFeatureData = GetFeatureData(swSubFeat, Level + 1)
                FeatData.AddSubFeat(SubFeatureData)
            Finally
                nextswSubFeat = CType(swSubFeat.GetNextSubFeature, Feature)
                Runtime.InteropServices.Marshal.ReleaseComObject(swSubFeat)
                swSubFeat = nextswSubFeat
                nextswSubFeat = Nothing
            End Try
        Loop

        Return FeatData
    End Function

    ''' <summary>
    ''' Returns the names of the dimensions displayed on the feature whose full name has the
    ''' feature's own name as its second "@"-separated segment, or Nothing when none qualify.
    ''' </summary>
    Private Function GetDimensionData( _
                ByVal swFeat As Feature _
                ) As List(Of String)

        Dim PartDimList As List(Of String) = Nothing
        Dim PartDimName As String
        Dim DimFullName As String
        Dim Pos1 As Integer
        Dim Pos2 As Integer

        Dim TargetFeatName As String = Nothing
        Dim DimParentName As String
        Dim swDim As Dimension
        Dim swDisp As DisplayDimension = Nothing
        Dim nextDispDim As DisplayDimension = Nothing
        swDim = Nothing

        '寸法表示名の取得
        TargetFeatName = swFeat.Name

        swDisp = CType(swFeat.GetFirstDisplayDimension, DisplayDimension)

        Do Until swDisp Is Nothing
            Try
                swDim = swDisp.GetDimension2(0)
                DimFullName = swDim.FullName
                Pos1 = DimFullName.IndexOf("@"c)
                Pos2 = DimFullName.IndexOf("@"c, Pos1 + 1)
                ' For "D1@Feat@Doc", Pos1 = 2 and Pos2 = 7, so the middle segment is the 4
                ' characters "Feat"; a full name with fewer than two "@" or an empty middle
                ' segment is ignored.
                If (Pos2 > -1) AndAlso (Pos1 > -1) AndAlso (Pos2 - Pos1 - 1) > 0 Then
                    PartDimName = swDim.Name
                    DimParentName = DimFullName.Substring(Pos1 + 1, Pos2 - Pos1 - 1)
                    If TargetFeatName = DimParentName Then
                        If PartDimList Is Nothing Then
                            PartDimList = New List(Of String)
                        End If
                        PartDimList.Add(PartDimName)
                    End If
                End If
            Finally
                Runtime.InteropServices.Marshal.ReleaseComObject(swDim)
                swDim = Nothing

                ' The next display dimension is requested from the feature with the current one as
                ' cursor, so it must be fetched before the current reference is released.
                nextDispDim = CType(swFeat.GetNextDisplayDimension(swDisp), DisplayDimension)
                Runtime.InteropServices.Marshal.ReleaseComObject(swDisp)
                swDisp = nextDispDim
                nextDispDim = Nothing
            End Try
        Loop

        Return PartDimList
    End Function

    ''' <summary>
    ''' Flattens the feature tree into LocalShowFeatList in depth-first order, each feature followed
    ''' by its sub-features, and records the indent Level - 1 for each name shown. A feature, and
    ''' its sub-tree at this position, is skipped if its name also occurs at any deeper level: the
    ''' loop checks FeatNameSetList from index Level, which holds level Level + 1 onward. Example: a
    ''' name found both at level 1 and as a level 2 sub-feature is omitted at the top and listed
    ''' under its parent with indent 1.
    ''' </summary>
    Private Sub CreateShowFeatList( _
                    ByVal FeatLevelArr() As FeatureDataClass, _
                    ByVal Level As Integer, _
                    ByVal LocalShowFeatList As List(Of String), _
                    ByVal LocalShowFeatIndentDic As Dictionary(Of String, Integer) _
                    )

        Dim FeatName As String
        For Each FeatData As FeatureDataClass In FeatLevelArr
            FeatName = FeatData.FeatName

            Dim ExistFlg As Boolean = False

            For i As Integer = Level To Me.FeatNameSetList.Count - 1
                If Me.FeatNameSetList(i).Contains(FeatName) Then
                    ExistFlg = True
                    Exit For
                End If
            Next

            If ExistFlg Then
                Continue For
            End If

            LocalShowFeatList.Add(FeatName)

            ' Only the first indent for a name is stored, so a name listed again later keeps its
            ' earlier indent.
            If LocalShowFeatIndentDic.ContainsKey(FeatName) = False Then
                LocalShowFeatIndentDic.Add(FeatName, Level - 1)
            End If


            If FeatData.SubFeatureCount > 0 Then
                Me.CreateShowFeatList(FeatData.SubFeatureArr, Level + 1, _
                            LocalShowFeatList, LocalShowFeatIndentDic)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Writes ShowFeatList into column 0 of dgvFeat, adding rows when the grid has fewer than the
    ''' list; extra rows are never removed. A name with indent n &gt; 0 is prefixed with 2n spaces,
    ''' so indent 2 gives four leading spaces; btnReadCSV_Click strips these again when matching
    ''' names.
    ''' </summary>
    Private Sub ShowDgvFeatList()

        Dim FeatName As String
        Dim TmpFeatNameIndent As Integer
        Dim term As Integer
        If Me.dgvFeat.RowCount < Me.ShowFeatList.Count Then
            For term = 1 To Me.ShowFeatList.Count - Me.dgvFeat.RowCount
                Me.dgvFeat.Rows.Add()
            Next
        End If

        TmpFeatNameIndent = 0
        For term = 0 To Me.ShowFeatList.Count - 1
            FeatName = Me.ShowFeatList(term)
            ' TryGetValue sets TmpFeatNameIndent to 0 when the name is missing, so unknown names
            ' are shown without indent.
            If Me.ShowFeatIndentDic.TryGetValue(FeatName, TmpFeatNameIndent) AndAlso TmpFeatNameIndent > 0 Then
                Me.dgvFeat.Rows(term).Cells(0).Value = New String(" "c, TmpFeatNameIndent * 2) & FeatName
            Else
                Me.dgvFeat.Rows(term).Cells(0).Value = FeatName
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes each (feature, dimension) pair as "dimension@feature" in column 0 of dgvDim, growing
    ''' the grid to at least ShowDimList.Count rows; column 1 with the typed new names is left as it
    ''' is.
    ''' </summary>
    Private Sub ShowDgvDimList()

        Dim TargetFeatName As String
        Dim DimName As String
        Dim term As Integer

        If Me.dgvDim.RowCount < Me.ShowDimList.Count Then
            For term = 1 To Me.ShowDimList.Count - Me.dgvDim.RowCount
                Me.dgvDim.Rows.Add()
            Next
        End If

        For term = 0 To Me.ShowDimList.Count - 1
            TargetFeatName = Me.ShowDimList(term).Key
            DimName = Me.ShowDimList(term).Value
            Me.dgvDim.Rows(term).Cells(0).Value = DimName & "@" & TargetFeatName
        Next
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                                            Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Picks the rename by the caption of the selected tab, writes any returned error strings to
    ''' the log, then shows the result message. The log is written only when the path is set and the
    ''' file already exists; a write failure shows its own message, after which the result message
    ''' still follows.
    ''' </summary>
    Private Sub btnRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                                            Handles btnRename.Click

        Dim ret As ResultDataClass = Nothing

        If Me.tclFtDmTab.SelectedTab.Text = "フィーチャー" Then
            ret = Me.FeatureRename()
        Else
            ret = Me.DimensionRename()
        End If

        If ret.ErrorStrArr.Length > 0 Then
            If (Me.LogFilePath IsNot Nothing) AndAlso (Me.LogFilePath.Length > 0) Then
                Try
                    If System.IO.File.Exists(Me.LogFilePath) Then
                        Me.WriteLogFile(Me.LogFilePath, ret.ErrorStrArr)
                    End If
                Catch ex As Exception
                    MessageBox.Show("ログファイルへのエラーの書き込みに失敗しました。", Me.DlgTitle)
                End Try
            End If
        End If

        MessageBox.Show(ret.ShowStr, Me.DlgTitle)
    End Sub

    ''' <summary>
    ''' Rows with an empty new name, or one equal to the current name ignoring case, are ignored; a
    ''' new name containing "@" aborts the whole request, as does having no accepted rename. The
    ''' early returns carry an empty error list, so nothing is logged for them.
    ''' </summary>
    Private Function FeatureRename() As ResultDataClass

        Dim CorrectNewFeatNameDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim FeatRowIndexDic As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim ForbiddenFeatNameDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ErrorFeatList As New List(Of String)

        Dim featname As String = ""
        Dim newfeatname As String = ""

        For term As Integer = 0 To Me.dgvFeat.RowCount - 1
            newfeatname = TryCast(Me.dgvFeat.Rows(term).Cells(1).Value, String)
            If newfeatname Is Nothing Then
                newfeatname = ""
            End If
            ' Row term of dgvFeat corresponds to entry term of ShowFeatList, which gives the
            ' current name for that row.
            featname = Me.ShowFeatList(term)

            If newfeatname.Length = 0 Then
                '変更後のフィーチャー名がない場合
            Else
                '変更後のフィーチャー名がある場合
                '変更前と変更後が同じであれば無視
                If featname.Equals(newfeatname, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                If newfeatname.Contains("@") = False Then
                    '禁則文字をチェック
                    CorrectNewFeatNameDic.Add(featname, newfeatname)
                    ' The row index is kept so that after the rename only that entry of
                    ' ShowFeatList is replaced.
                    FeatRowIndexDic.Add(featname, term)
                Else
                    'フィーチャー名に禁則文字(@)が含まれている
                    ForbiddenFeatNameDic.Add(featname, newfeatname)
                End If
            End If
        Next

        '禁則文字(@)があれば終了
        If ForbiddenFeatNameDic.Count > 0 Then
            Return New ResultDataClass(False, _
                    "変更後のフィーチャー名に禁則文字(@)が含まれているものがあります。", ErrorFeatList.ToArray)
        End If

        '変更後のフィーチャー名が存在しない場合は終了
        If CorrectNewFeatNameDic.Count = 0 Then
            Return New ResultDataClass(False, _
                    "変更後のフィーチャー名が設定されていません。", ErrorFeatList.ToArray)
        End If

        'フィーチャー名重複チェック
        Dim ExistFeatNameSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Every existing name that is not being renamed stays occupied; each new name is then
        ' added, and a failed Add means it collides with a kept name or another new name. Renaming
        ' A to B while B is unchanged is rejected, but swapping A to B and B to A passes because
        ' both old names are left out of the set.
        For Each FeatureName As String In Me.FeatNameSet
            If CorrectNewFeatNameDic.ContainsKey(FeatureName) = False Then
                ExistFeatNameSet.Add(FeatureName)
            End If
        Next

        Dim ConflictFeatNameDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As KeyValuePair(Of String, String) In CorrectNewFeatNameDic
            If ExistFeatNameSet.Add(pair.Value) = False Then
                ConflictFeatNameDic.Add(pair.Key, pair.Value)
            End If
        Next

        If ConflictFeatNameDic.Count > 0 Then
            Return New ResultDataClass(False, _
                    "変更後のフィーチャー名が既存のフィーチャー名と重複しています。", ErrorFeatList.ToArray)
        End If

        '実行確認
        Dim ProgForm As ProgressForm_Feat = _
                    New ProgressForm_Feat(Me.swApp, CorrectNewFeatNameDic)

        Dim ProgResult As Boolean
        Dim ProgMsg As String

        Try
            ProgForm.StartPosition = FormStartPosition.CenterParent
            ProgForm.ShowDialog(Me)
            ProgResult = ProgForm.Result
            ProgMsg = ProgForm.ResultMessage
            ConflictFeatNameDic = ProgForm.ErrorDic
            ErrorFeatList = ProgForm.ErrorStrList

            ProgForm.Close()
        Finally
            If ProgForm IsNot Nothing Then
                ProgForm.Dispose()
                ProgForm = Nothing
            End If
        End Try

        ' On a failed run the name sets and lists of this form are left unchanged and only the
        ' dialog's message and errors are returned.
        If ProgResult = False Then
            Return New ResultDataClass(ProgResult, ProgMsg, ErrorFeatList.ToArray)
        End If

        '対象であっても変更できなったフィーチャーは対象からはずす
        For Each pair As KeyValuePair(Of String, String) In ConflictFeatNameDic
            If CorrectNewFeatNameDic.ContainsKey(pair.Key) Then
                CorrectNewFeatNameDic.Remove(pair.Key)
            End If
        Next

        ' Old names are removed during the loop and new names collected in temporary sets, then
        ' merged afterwards; updating in place would break a swap: with A to B and B to A, adding
        ' B while handling A and then removing B while handling B would lose it.
        Dim TmpFeatNameSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim ChangedFeatNameSetList As New List(Of HashSet(Of String))

        For i As Integer = 0 To Me.FeatNameSetList.Count - 1
            ChangedFeatNameSetList.Add(New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
        Next

        Dim TmpShowFeatIndentDic As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim ChangedFeatDimNameDic As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each pair As KeyValuePair(Of String, String) In CorrectNewFeatNameDic
            featname = pair.Key
            newfeatname = pair.Value

            Me.ShowFeatList(FeatRowIndexDic(featname)) = newfeatname
            If Me.FeatNameSet.Contains(featname) Then
                TmpFeatNameSet.Add(newfeatname)
                Me.FeatNameSet.Remove(featname)
            End If

            For i As Integer = 0 To Me.FeatNameSetList.Count - 1
                If Me.FeatNameSetList(i).Contains(featname) Then
                    ChangedFeatNameSetList(i).Add(newfeatname)
                    Me.FeatNameSetList(i).Remove(featname)
                End If
            Next i

            ' The indent and the dimension set move to the new name key, so the redisplay and
            ' later dimension renames find them.
            If Me.ShowFeatIndentDic.ContainsKey(featname) Then
                TmpShowFeatIndentDic.Add(newfeatname, Me.ShowFeatIndentDic(featname))
                Me.ShowFeatIndentDic.Remove(featname)
            End If

            If Me.FeatDimNameDic.ContainsKey(featname) Then
                ChangedFeatDimNameDic.Add(newfeatname, Me.FeatDimNameDic(featname))
                Me.FeatDimNameDic.Remove(featname)
            End If
        Next pair


        Me.FeatNameSet.UnionWith(TmpFeatNameSet)

        For i As Integer = 0 To Me.FeatNameSetList.Count - 1
            Me.FeatNameSetList(i).UnionWith(ChangedFeatNameSetList(i))
        Next

        For Each pair As KeyValuePair(Of String, Integer) In TmpShowFeatIndentDic
            If Me.ShowFeatIndentDic.ContainsKey(pair.Key) = False Then
                Me.ShowFeatIndentDic.Add(pair.Key, pair.Value)
            End If
        Next pair

        For Each pair As KeyValuePair(Of String, HashSet(Of String)) In ChangedFeatDimNameDic
            If Me.FeatDimNameDic.ContainsKey(pair.Key) = False Then
                Me.FeatDimNameDic.Add(pair.Key, pair.Value)
            End If
        Next pair


        '寸法リスト
        newfeatname = ""
        ' Dimension rows keep their dimension name but switch their feature key to the new feature
        ' name, so dgvDim then shows "dimension@newname".
        For term As Integer = 0 To Me.ShowDimList.Count - 1
            featname = Me.ShowDimList(term).Key
            If CorrectNewFeatNameDic.TryGetValue(featname, newfeatname) Then
                Me.ShowDimList(term) = _
                        New KeyValuePair(Of String, String)(newfeatname, Me.ShowDimList(term).Value)
            End If
        Next term


        'フィーチャーリストの再表示
        Me.ShowDgvFeatList()
        '寸法リストの再表示
        Me.ShowDgvDimList()

        '処理終了
        Dim ResultMsg As String = "フィーチャー名の変更処理が終了しました。"

        ' The run still counts as successful when some features failed; those appear only in the
        ' message and the log.
        If ErrorFeatList.Count > 0 Then
            ResultMsg += vbCrLf & "名前を変更できなかったフィーチャーがあります。"
        End If

        Return New ResultDataClass(True, ResultMsg, ErrorFeatList.ToArray)
    End Function


    ''' <summary>
    ''' Same flow as FeatureRename but grouped per feature: accepted renames are kept as feature to
    ''' (old dimension to new dimension), with a parallel map to each dimension's dgvDim row. A new
    ''' name containing any of "@", "+", "-" or "=" aborts the request, as does having nothing to
    ''' rename.
    ''' </summary>
    Private Function DimensionRename() As ResultDataClass

        Dim CorrectNewDimNameDicDic As _
                        New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim featCorrectNewDimNameDic As Dictionary(Of String, String) = Nothing

        Dim FeatRowIndexDicDic As _
                            New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase)
        Dim featRowIndexDic As Dictionary(Of String, Integer) = Nothing

        Dim ErrorDimNameDicDic As _
                        New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim ErrorDimNameDic As Dictionary(Of String, String) = Nothing

        Dim ErrorDimList As New List(Of String)

        Dim FeatName As String
        Dim DimName As String
        Dim newDimName As String
        Dim KinsokuMozi() As Char = {"@"c, "+"c, "-"c, "="c}
        Dim DimNameCharIdx As Integer

        '寸法名
        DimName = ""
        newDimName = ""
        For Term As Integer = 0 To Me.dgvDim.RowCount - 1
            ' A cell never edited holds Nothing, which becomes an empty string and is skipped.
            newDimName = CStr(If(Me.dgvDim.Rows(Term).Cells(1).Value, ""))

            ' Row Term of dgvDim matches entry Term of ShowDimList, giving the feature and current
            ' dimension of that row.
            FeatName = Me.ShowDimList(Term).Key
            DimName = Me.ShowDimList(Term).Value

            If newDimName.Length = 0 Then
                '変更後の寸法名がない場合
                Continue For
            Else
                '変更後の寸法名がある場合
                '変更前と変更後が同じであれば無視
                If DimName.Equals(newDimName, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                DimNameCharIdx = newDimName.IndexOfAny(KinsokuMozi)
                If DimNameCharIdx = -1 Then
                    '禁則文字をチェック
                    If CorrectNewDimNameDicDic.TryGetValue(FeatName, featCorrectNewDimNameDic) = False Then
                        featCorrectNewDimNameDic = _
                                New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        CorrectNewDimNameDicDic.Add(FeatName, featCorrectNewDimNameDic)

                        featRowIndexDic = _
                                New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                        FeatRowIndexDicDic.Add(FeatName, featRowIndexDic)
                    End If
                    featCorrectNewDimNameDic.Add(DimName, newDimName)
                    featRowIndexDic.Add(DimName, Term)
                Else
                    '寸法名に禁則文字(@+-=)が含まれている
                    If ErrorDimNameDicDic.TryGetValue(FeatName, ErrorDimNameDic) = False Then
                        ErrorDimNameDic = _
                                    New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        ErrorDimNameDicDic.Add(FeatName, ErrorDimNameDic)
                    End If

                    ErrorDimNameDic.Add(DimName, newDimName)
                End If
            End If
        Next

        '禁則文字(@+-=)があれば終了
        If ErrorDimNameDicDic.Count > 0 Then
            Return New ResultDataClass(False, _
                    "変更後の寸法名に禁則文字(@+-=)が含まれているものがあります。", ErrorDimList.ToArray)
        End If


        If CorrectNewDimNameDicDic.Count = 0 Then
            Return New ResultDataClass(False, _
                        "変更後の寸法名の設定がされていません。", ErrorDimList.ToArray)
        End If

        '寸法名重複チェック
        Dim ExistDimNameSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim FeatDimOrgNameSet As HashSet(Of String) = Nothing
        For Each pair_FeatNameDic As KeyValuePair(Of String, Dictionary(Of String, String)) In CorrectNewDimNameDicDic
            FeatName = pair_FeatNameDic.Key
            featCorrectNewDimNameDic = pair_FeatNameDic.Value
            ' Every feature key of ShowDimList was given a set in FeatDimNameDic when the form was
            ' shown, and FeatureRename moves both keys together, so the lookup finds an entry.
            FeatDimOrgNameSet = Me.FeatDimNameDic.Item(FeatName)

            '変更しない寸法名を既存の寸法名セットに追加
            For Each DimOrgName As String In FeatDimOrgNameSet
                If featCorrectNewDimNameDic.ContainsKey(DimOrgName) = False Then
                    ExistDimNameSet.Add(DimOrgName)
                End If
            Next DimOrgName

            '寸法名重複があるか調べる
            For Each pair_DimNewNameDic As KeyValuePair(Of String, String) In featCorrectNewDimNameDic
                If ExistDimNameSet.Add(pair_DimNewNameDic.Value) = False Then
                    '重複がある場合は寸法変更できない寸法として一覧に追加
                    If ErrorDimNameDicDic.TryGetValue(FeatName, ErrorDimNameDic) = False Then
                        ErrorDimNameDic = _
                                    New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        ErrorDimNameDicDic.Add(FeatName, ErrorDimNameDic)
                    End If

                    ErrorDimNameDic.Add(pair_DimNewNameDic.Key, pair_DimNewNameDic.Value)
                End If
            Next pair_DimNewNameDic

            ExistDimNameSet.Clear()

        Next pair_FeatNameDic

        If ErrorDimNameDicDic.Count > 0 Then
            Return New ResultDataClass(False, _
                        "変更後の寸法名が既存の寸法名と重複しています。", ErrorDimList.ToArray)
        End If


        '実行確認
        Dim ProgForm As ProgressForm_Dim = _
                    New ProgressForm_Dim(Me.swApp, CorrectNewDimNameDicDic, Me.FeatDimNameDic)

        Dim ProgResult As Boolean
        Dim ProgMsg As String

        Try
            ProgForm.StartPosition = FormStartPosition.CenterParent
            ProgForm.ShowDialog(Me)
            ProgResult = ProgForm.Result
            ProgMsg = ProgForm.ResultMessage
            ErrorDimNameDicDic = ProgForm.ErrorFeatDic
            ErrorDimList = ProgForm.ErrorStrList

            ProgForm.Close()
        Finally
            If ProgForm IsNot Nothing Then
                ProgForm.Dispose()
                ProgForm = Nothing
            End If
        End Try

        If ProgResult = False Then
            Return New ResultDataClass(ProgResult, ProgMsg, ErrorDimList.ToArray)
        End If


        '対象であっても変更できなったフィーチャーは対象からはずす
        For Each pair_FeatNameDic As KeyValuePair(Of String, Dictionary(Of String, String)) In ErrorDimNameDicDic
            FeatName = pair_FeatNameDic.Key
            ErrorDimNameDic = pair_FeatNameDic.Value

            If CorrectNewDimNameDicDic.TryGetValue(FeatName, featCorrectNewDimNameDic) Then

                If ErrorDimNameDic IsNot Nothing Then

                    For Each pair_DimNewNameDic As KeyValuePair(Of String, String) In ErrorDimNameDic
                        '対象の寸法のうち変更に失敗した寸法を対象から外す
                        If featCorrectNewDimNameDic.ContainsKey(pair_DimNewNameDic.Key) Then
                            featCorrectNewDimNameDic.Remove(pair_DimNewNameDic.Key)
                        End If
                    Next pair_DimNewNameDic

                    If featCorrectNewDimNameDic.Count = 0 Then
                        CorrectNewDimNameDicDic.Remove(FeatName)
                    End If

                Else
                    CorrectNewDimNameDicDic.Remove(FeatName)
                End If
            End If
        Next

        ' As in FeatureRename, old names are removed first and new names merged per feature
        ' afterwards, so swapping two dimension names of one feature keeps both; the set is
        ' cleared before the next feature.
        Dim ChangedDimNameSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each pair_FeatNameDic As KeyValuePair(Of String, Dictionary(Of String, String)) In CorrectNewDimNameDicDic
            FeatName = pair_FeatNameDic.Key
            featCorrectNewDimNameDic = pair_FeatNameDic.Value

            featRowIndexDic = FeatRowIndexDicDic(FeatName)

            '寸法リスト1
            For Each pair_DimNewNameDic As KeyValuePair(Of String, String) In featCorrectNewDimNameDic
                DimName = pair_DimNewNameDic.Key
                newDimName = pair_DimNewNameDic.Value

                ' Only the row recorded for this dimension is rewritten, and it keeps its feature
                ' key.
                Me.ShowDimList(featRowIndexDic(DimName)) = _
                        New KeyValuePair(Of String, String)(FeatName, newDimName)

                '寸法リスト2
                FeatDimOrgNameSet = Me.FeatDimNameDic(FeatName)
                If FeatDimOrgNameSet.Contains(DimName) Then
                    ChangedDimNameSet.Add(newDimName)
                    FeatDimOrgNameSet.Remove(DimName)
                End If
            Next pair_DimNewNameDic

            '寸法リスト2
            FeatDimOrgNameSet.UnionWith(ChangedDimNameSet)
            ChangedDimNameSet.Clear()
        Next pair_FeatNameDic


        '寸法リストの再表示
        Me.ShowDgvDimList()

        '処理終了
        Dim ResultMsg As String = "寸法名の変更が終了しました。"

        If ErrorDimList.Count > 0 Then
            ResultMsg += vbCrLf & "名前を変更できなかった寸法があります。"
        End If

        Return New ResultDataClass(True, ResultMsg, ErrorDimList.ToArray)
    End Function

    ''' <summary>
    ''' Fills column 1 of the grid on the selected tab from a CSV: column 0 text, with leading
    ''' spaces removed, is mapped to the first row showing it, and each CSV pair whose first field
    ''' matches such a name exactly and case-sensitively sets that row's new name. CSV names with no
    ''' matching row are ignored without notice; on the dimension tab the first field must be in the
    ''' "dimension@feature" form shown in the grid.
    ''' </summary>
    Private Sub btnReadCSV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadCSV.Click
        Dim ImportCSVFile As String
        Using OFD As New OpenFileDialog()
            OFD.FileName = ""
            OFD.Filter = "CSVファイル(*.csv)|*.csv"
            OFD.Title = "読み込みCSVファイルを指定してください。"

            If OFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ImportCSVFile = OFD.FileName
            Else
                Return
            End If
        End Using

        Dim CSVData As List(Of KeyValuePair(Of String, String)) = Nothing
        Try
            CSVData = Me.ReadCSV(ImportCSVFile)
        Catch ex As Exception
            MessageBox.Show("指定されたCSVファイルが読み込めません。" & vbCrLf _
                                    & ex.Message, Me.DlgTitle)

            Return
        End Try

        ' ReadCSV does not return the header record, so a file holding only a header line ends
        ' here.
        If CSVData.Count = 0 Then
            MessageBox.Show("指定されたCSVファイルに何も設定されていません。", Me.DlgTitle)
            Return
        End If


        Dim DgvDataDic As New Dictionary(Of String, Integer)
        Dim targetDgvDataName As String

        Dim targetDgv As DataGridView
        If Me.tclFtDmTab.SelectedTab.Text = "フィーチャー" Then
            targetDgv = Me.dgvFeat
        Else
            targetDgv = Me.dgvDim
        End If


        For term As Integer = 0 To targetDgv.RowCount - 1
            targetDgvDataName = TryCast(targetDgv.Rows(term).Cells(0).Value, String)
            If targetDgvDataName Is Nothing Then
                targetDgvDataName = ""
            End If
            If targetDgvDataName.StartsWith(" ") Then
                targetDgvDataName = targetDgvDataName.TrimStart(" "c)
            End If

            If targetDgvDataName.Length = 0 Then
                Continue For
            End If

            ' Duplicates keep the first row, so a name shown twice only receives its CSV value in
            ' its upper row.
            If DgvDataDic.ContainsKey(targetDgvDataName) = True Then
                Continue For
            End If

            DgvDataDic.Add(targetDgvDataName, term)

        Next term

        Dim DgvDataName As String
        Dim DgvNewStr As String
        Dim TargetIndex As Integer
        TargetIndex = 0

        For Each CSVPair As KeyValuePair(Of String, String) In CSVData
            DgvDataName = CSVPair.Key
            DgvNewStr = CSVPair.Value

            If DgvDataDic.TryGetValue(DgvDataName, TargetIndex) Then
                targetDgv.Rows(TargetIndex).Cells(1).Value = DgvNewStr
            End If
        Next

        MessageBox.Show("指定したCSVファイルの読み込みが完了しました。", Me.DlgTitle)
    End Sub

    ''' <summary>
    ''' Reads a UTF-8, comma-delimited file with TextFieldParser and returns (field 0, field 1)
    ''' pairs. The first record is read and discarded as a header; records with fewer than two
    ''' fields or an empty first field are skipped, and fields beyond the second are ignored. An
    ''' empty second field is kept, which puts an empty new name in the grid.
    ''' </summary>
    Private Function ReadCSV( _
                        ByVal CSVFilePath As String _
                        ) As List(Of KeyValuePair(Of String, String))

        Dim ReturnCollection As New List(Of KeyValuePair(Of String, String))

        Using fp As New FileIO.TextFieldParser(CSVFilePath, System.Text.Encoding.UTF8)

            Try
                fp.TextFieldType = FileIO.FieldType.Delimited
                fp.SetDelimiters(",")

                'ヘッダ読み込み
                Dim strs() As String = Nothing
                Dim str1 As String
                Dim str2 As String

                strs = fp.ReadFields()

                Do While fp.EndOfData = False
                    strs = fp.ReadFields()

                    If strs.Length < 2 Then
                        Continue Do
                    End If

                    str1 = strs(0)
                    str2 = strs(1)

                    If str1.Length = 0 Then
                        Continue Do
                    End If

                    ReturnCollection.Add(New KeyValuePair(Of String, String)(str1, str2))
                Loop

            Finally
                fp.Close()
            End Try
        End Using

        Return ReturnCollection
    End Function

    Private Sub btnWriteCSV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteCSV.Click
        Dim ExportCSVFilePath As String
        Using SFD As New SaveFileDialog()
            SFD.FileName = ""
            SFD.Filter = "CSVファイル(*.csv)|*.csv"
            SFD.Title = "出力先を指定してください。"

            If SFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ExportCSVFilePath = SFD.FileName
            Else
                Return
            End If
        End Using

        Try
            Dim dgvdata As List(Of KeyValuePair(Of String, String))
            If Me.tclFtDmTab.SelectedTab.Text = "フィーチャー" Then
                dgvdata = Me.GetGridData(Me.dgvFeat)
            Else
                dgvdata = Me.GetGridData(Me.dgvDim)
            End If

            Me.WriteCSV(ExportCSVFilePath, dgvdata)
        Catch ex As Exception
            MessageBox.Show("指定した出力先に出力できませんでした。" & vbCrLf _
                    & ex.Message, Me.DlgTitle)
            Return
        End Try

        MessageBox.Show("指定した出力先への出力が完了しました。", Me.DlgTitle)
    End Sub

    Private Function GetGridData( _
                ByVal dgv As DataGridView _
                ) As List(Of KeyValuePair(Of String, String))

        ' Capacity is the row count plus one for the header pair.
        Dim ReturnCollection As New List(Of KeyValuePair(Of String, String))(dgv.RowCount + 1)

        Dim CurrentName As String
        Dim NewName As String

        '先頭行に見出し追加
        ReturnCollection.Add(New KeyValuePair(Of String, String) _
                    (dgv.Columns(0).HeaderText, dgv.Columns(1).HeaderText))

        '2行目以降にグリッドデータ
        For Term As Integer = 0 To dgv.RowCount - 1
            CurrentName = TryCast(dgv.Rows(Term).Cells(0).Value, String)
            If CurrentName Is Nothing Then
                CurrentName = ""
            End If
            NewName = TryCast(dgv.Rows(Term).Cells(1).Value, String)
            If NewName Is Nothing Then
                NewName = ""
            End If

            ReturnCollection.Add(New KeyValuePair(Of String, String)(CurrentName, NewName))
        Next Term

        Return ReturnCollection
    End Function

    Private Sub WriteCSV( _
            ByVal CSVFilePath As String, _
            ByVal GridDataList As List(Of KeyValuePair(Of String, String)) _
            )

        ' The file is overwritten rather than appended to, in UTF-8.
        Using sw As New IO.StreamWriter(CSVFilePath, False, System.Text.Encoding.UTF8)

            Dim sb As New System.Text.StringBuilder(200)

            For Each gridrow As KeyValuePair(Of String, String) In GridDataList
                ' Each row's two values go into the builder through the AppendCSV and AppendCCSV
                ' extension methods, are written as one line, and the builder is cleared for the
                ' next row.
                sb.AppendCSV(gridrow.Key)
                sb.AppendCCSV(gridrow.Value)

                '1行出力
                sw.WriteLine(sb.ToString)
                'CSVファイルへの出力バッファを消去
                sb.Clear()
            Next gridrow
        End Using
    End Sub


    ''' <summary>
    ''' Appends to the log in UTF-8: a timestamped header line, one line per error string and a
    ''' blank separator line.
    ''' </summary>
    Private Sub WriteLogFile( _
                ByVal LogFilePath As String, _
                ByVal ErrorStrArr() As String _
                )
        Using sw As New IO.StreamWriter(LogFilePath, True, System.Text.Encoding.UTF8)
            '処理日時とログ
            sw.WriteLine(Now.ToString("yyyy年MM月dd日HH時mm分ss秒") & "実行時のログ")
            For Each errstr As String In ErrorStrArr
                sw.WriteLine(errstr)
            Next errstr
            sw.WriteLine()
        End Using
    End Sub
End Class
