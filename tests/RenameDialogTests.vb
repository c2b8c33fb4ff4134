''' <summary>
''' Exercises FtDmRenameDialog end to end: each test writes a part from lines, shows the dialog
''' through the Driver helpers, types old and new names into a grid, clicks a button and compares
''' the recorded message boxes. Afterwards the part is checked through Feat and DimNames and the
''' grids are reread. For rejected batches, an unchanged save flag and unchanged names show that
''' nothing was partly renamed.
''' </summary>
Public Class RenameDialogTests
    ''' <summary>
    ''' Each line gives a name, a type and any dimension names, separated by bars, and two leading
    ''' spaces nest a feature one level under the line above. As the next test asserts, the listing
    ''' starts at the first RefPlane, keeps this indentation, shows Sketch1 and Sketch2 only under
    ''' the features using them, and leaves out Folder1.
    ''' </summary>
    Private Shared ReadOnly PartLines As String() = {
        "Comments|CommentsFolder",
        "Annotations|DetailCabinet",
        "Front Plane|RefPlane",
        "Top Plane|RefPlane",
        "Origin|OriginProfileFeature",
        "Sketch1|ProfileFeature|D1|D2",
        "Boss-Extrude1|Extrusion|D1",
        "  Sketch1",
        "Folder1|FtrFolder",
        "Sketch2|ProfileFeature|D1",
        "Cut-Extrude1|Cut|D1",
        "  Sketch2",
        "    Point1|RefPoint"}

    Private Shared Function Feat(ByVal swApp As SldWorks, ByVal name As String) As Feature
        Return CType(Part(swApp).FeatureByName(name), Feature)
    End Function

    ''' <summary>
    ''' Walks the feature's display dimensions from the first until GetNextDisplayDimension gives
    ''' Nothing, collecting each dimension's bare name, so the order shows where swapped names ended
    ''' up.
    ''' </summary>
    Private Shared Function DimNames(ByVal swApp As SldWorks, ByVal feature As String) As List(Of String)
        Dim names As New List(Of String)
        Dim owner As Feature = Feat(swApp, feature)
        Dim disp As DisplayDimension = CType(owner.GetFirstDisplayDimension(), DisplayDimension)
        Do Until disp Is Nothing
            names.Add(disp.GetDimension2(0).Name)
            disp = CType(owner.GetNextDisplayDimension(disp), DisplayDimension)
        Loop
        Return names
    End Function

    <Fact>
    Public Sub ListsFeaturesFromTheFirstRefPlaneAndTheirDimensions()
        Using dlg As FtDmRenameDialog = ShowDialog(OpenPart(PartLines))
            Assert.Equal({"Front Plane", "Top Plane", "Origin", "Boss-Extrude1", "  Sketch1", "Cut-Extrude1", "  Sketch2", "    Point1"},
                         Column(dlg, "dgvFeat"))
            ' Dimensions appear as name@feature in listing order, with a nested sketch's
            ' dimensions before those of the feature above it.
            Assert.Equal({"D1@Sketch1", "D2@Sketch1", "D1@Boss-Extrude1", "D1@Sketch2", "D1@Cut-Extrude1"}, Column(dlg, "dgvDim"))
        End Using
    End Sub

    <Fact>
    Public Sub ListingSkipsNumberedCopiesOfTopLevelFeaturesAndFolders()
        Using dlg As FtDmRenameDialog = ShowDialog(OpenPart(
                "Front Plane|RefPlane", "Sketch1|ProfileFeature", "Mirror1|Mirror",
                "  Sketch1<2>|ProfileFeature", "  Copy<3>|ProfileFeature", "  Folder2|FtrFolder", "    Inner|ProfileFeature"))
            ' Sketch1<2> repeats a top-level name with a number and is dropped, Copy<3> has no
            ' top-level original and stays, and Folder2 is dropped together with the feature
            ' inside it.
            Assert.Equal({"Front Plane", "Sketch1", "Mirror1", "  Copy<3>"}, Column(dlg, "dgvFeat"))
        End Using
    End Sub

    <Fact>
    Public Sub RenamesSeveralFeaturesAtOnceIncludingASwap()
        Dim swApp As SldWorks = OpenPart(PartLines)
        Using dlg As FtDmRenameDialog = ShowDialog(swApp)
            ' Pairs of old and new names: Sketch1 and Sketch2 trade names in one batch while
            ' Boss-Extrude1 becomes Base.
            Type(dlg, "dgvFeat", "Sketch1", "Sketch2", "Sketch2", "Sketch1", "Boss-Extrude1", "Base")
            Assert.Equal({Title & "フィーチャー名の変更処理が終了しました。"}, Click(dlg, "btnRename"))

            Assert.Equal("Extrusion", Feat(swApp, "Base").GetTypeName2())
            ' D2 belonged only to the original Sketch1, so finding it on the feature now called
            ' Sketch2 proves the names really moved.
            Assert.NotNull(Feat(swApp, "Sketch2").Parameter("D2"))
            Assert.Null(Feat(swApp, "Sketch1").Parameter("D2"))
            Assert.Equal({"Front Plane", "Top Plane", "Origin", "Base", "  Sketch2", "Cut-Extrude1", "  Sketch1", "    Point1"},
                         Column(dlg, "dgvFeat"))
            Assert.Equal({"D1@Sketch2", "D2@Sketch2", "D1@Base", "D1@Sketch1", "D1@Cut-Extrude1"}, Column(dlg, "dgvDim"))
        End Using
    End Sub

    <Fact>
    Public Sub RejectsABatchWithAnAtSignNoNewNameOrATakenName()
        Dim swApp As SldWorks = OpenPart(PartLines)
        Using dlg As FtDmRenameDialog = ShowDialog(swApp)
            ' Each batch is rejected whole: Boss-Extrude1 to Base is valid but is not applied
            ' beside Cut@1, and the clash check ignores case and also covers Annotations, which is
            ' never listed.
            Dim cases = {
                ({"Boss-Extrude1", "Base", "Cut-Extrude1", "Cut@1"}, "変更後のフィーチャー名に禁則文字(@)が含まれているものがあります。"),
                (New String() {}, "変更後のフィーチャー名が設定されていません。"),
                ({"Boss-Extrude1", "top plane"}, "変更後のフィーチャー名が既存のフィーチャー名と重複しています。"),
                ({"Boss-Extrude1", "ANNOTATIONS"}, "変更後のフィーチャー名が既存のフィーチャー名と重複しています。")}
            For Each c In cases
                Type(dlg, "dgvFeat", c.Item1)
                Assert.Equal({Title & c.Item2}, Click(dlg, "btnRename"))
            Next
            Assert.False(Part(swApp).GetSaveFlag())
            Assert.NotNull(Feat(swApp, "Boss-Extrude1"))
            Assert.Equal("Boss-Extrude1", Column(dlg, "dgvFeat")(3))
        End Using
    End Sub

    <Fact>
    Public Sub SwapsDimensionNamesAndReportsThoseThatDoNotTake()
        Dim swApp As SldWorks = OpenPart(PartLines)
        Using dlg As FtDmRenameDialog = ShowDialog(swApp)
            Find(Of TabControl)(dlg, "tclFtDmTab").SelectedIndex = 1
            Type(dlg, "dgvDim", "D1@Sketch1", "D2", "D2@Sketch1", "D1")
            Assert.Equal({Title & "寸法名の変更が終了しました。"}, Click(dlg, "btnRename"))

            Assert.Equal({"D2", "D1"}, DimNames(swApp, "Sketch1"))
            Assert.Equal({"D2@Sketch1", "D1@Sketch1", "D1@Boss-Extrude1", "D1@Sketch2", "D1@Cut-Extrude1"}, Column(dlg, "dgvDim"))
        End Using

        ' After the listing, Sketch1's D3 takes the name Y, and Sketch2's X0 to X5 the temporary
        ' names that D1@Sketch2 would be parked under in the next seconds.
        swApp = OpenPart("Front Plane|RefPlane", "Sketch1|ProfileFeature|D1|D2|D3", "Sketch2|ProfileFeature|D1|D2|X0|X1|X2|X3|X4|X5")
        Using dlg As FtDmRenameDialog = ShowDialog(swApp)
            Find(Of TabControl)(dlg, "tclFtDmTab").SelectedIndex = 1
            Dim listed As String() = Column(dlg, "dgvDim")
            Type(dlg, "dgvDim", "D1@Sketch1", "D2", "D2@Sketch1", "Y", "D1@Sketch2", "D2", "D2@Sketch2", "D1")
            CType(Feat(swApp, "Sketch1").Parameter("D3"), Dimension).Name = "Y"
            For k As Integer = 0 To 5
                ' For a click in second s, X0 to X5 hold the parking names for s through s+5, each
                ' in the form D1_, time stamp, _1.
                CType(Feat(swApp, "Sketch2").Parameter("X" & k), Dimension).Name = "D1_" & Now.AddSeconds(k).ToString("yyyyMMddHHmmss") & "_1"
            Next
            Assert.Equal({Title & "寸法名の変更が終了しました。" & vbCrLf & "名前を変更できなかった寸法があります。"}, Click(dlg, "btnRename"))

            ' Neither sketch changed: Sketch1 keeps D1 and D2 although only D2 to Y was blocked,
            ' and Sketch2 keeps both names too.
            Assert.Equal({"D1", "D2", "Y"}, DimNames(swApp, "Sketch1"))
            Assert.Equal({"D1", "D2"}, DimNames(swApp, "Sketch2").Take(2))
            Assert.Equal(listed, Column(dlg, "dgvDim"))
        End Using
    End Sub

    <Fact>
    Public Sub RejectsDimensionNamesWithForbiddenCharactersOrHeldByTheFeature()
        Dim swApp As SldWorks = OpenPart(PartLines)
        Using dlg As FtDmRenameDialog = ShowDialog(swApp)
            Find(Of TabControl)(dlg, "tclFtDmTab").SelectedIndex = 1
            For Each newName As String In {"A@B", "A+B", "A-B", "A=B"}
                Type(dlg, "dgvDim", "D1@Sketch1", newName)
                Assert.Equal({Title & "変更後の寸法名に禁則文字(@+-=)が含まれているものがあります。"}, Click(dlg, "btnRename"))
            Next
            ' d2 differs from Sketch1's own D2 only in case, and the check counts that as a clash.
            Type(dlg, "dgvDim", "D1@Sketch1", "d2")
            Assert.Equal({Title & "変更後の寸法名が既存の寸法名と重複しています。"}, Click(dlg, "btnRename"))
            Assert.False(Part(swApp).GetSaveFlag())
        End Using
    End Sub

    <Fact>
    Public Sub WritesAndReadsTheGridAsCsv()
        Using dlg As FtDmRenameDialog = ShowDialog(OpenPart(
                "Front Plane|RefPlane", "Sketch1|ProfileFeature", "Boss,1|Extrusion", "  Sketch1"))
            Dim csv As String = TempPath("out.csv")
            Type(dlg, "dgvFeat", "Front Plane", "Plane ""F""")
            Assert.Equal({Title & "指定した出力先への出力が完了しました。"}, Click(dlg, "btnWriteCSV", csv))
            ' A header, then one row per listed feature with its indentation kept; fields with
            ' commas or quotes are quoted with inner quotes doubled, and an empty new name leaves
            ' a trailing comma.
            Assert.Equal({"変更前フィーチャー名,変更後フィーチャー名", "Front Plane,""Plane """"F""""""", """Boss,1"",", "  Sketch1,"},
                         File.ReadAllLines(csv))

            ' Rows match listed names after trimming, so Sketch1 fills the indented row, while
            ' Unknown matches no row and is ignored.
            File.WriteAllLines(csv, {"変更前フィーチャー名,変更後フィーチャー名", """Boss,1"",Base", "Sketch1,Profile", "Unknown,X"})
            Type(dlg, "dgvFeat")
            Assert.Equal({Title & "指定したCSVファイルの読み込みが完了しました。"}, Click(dlg, "btnReadCSV", csv))
            Assert.Equal({Nothing, "Base", "Profile"}, Column(dlg, "dgvFeat", 1))

            File.WriteAllLines(csv, {"変更前フィーチャー名,変更後フィーチャー名"})
            Assert.Equal({Title & "指定されたCSVファイルに何も設定されていません。"}, Click(dlg, "btnReadCSV", csv))
        End Using
    End Sub

    <Fact>
    Public Sub LogsFeaturesTheProgressFormCouldNotRename()
        Dim swApp As SldWorks = OpenPart(PartLines)
        Dim log As String = TempPath("NordaNia.log")
        File.WriteAllText(log, "")
        Using dlg As FtDmRenameDialog = ShowDialog(swApp, log)
            ' Renaming Boss-Extrude1 after the listing makes its entry fail, and Cut-Extrude1 then
            ' clashes with the name Renamed now taken; both failures reach the log.
            Feat(swApp, "Boss-Extrude1").Name = "Renamed"
            Type(dlg, "dgvFeat", "Boss-Extrude1", "Base", "Cut-Extrude1", "Renamed")
            Assert.Equal({Title & "フィーチャー名の変更処理が終了しました。" & vbCrLf & "名前を変更できなかったフィーチャーがあります。"},
                         Click(dlg, "btnRename"))
            Assert.Contains("フィーチャーBoss-Extrude1の名前が変更できません。", File.ReadAllText(log))
            Assert.Contains("フィーチャーCut-Extrude1の名前が変更できません。", File.ReadAllText(log))
            Assert.Equal("Boss-Extrude1", Column(dlg, "dgvFeat")(3))
            Assert.Equal("Cut-Extrude1", Column(dlg, "dgvFeat")(5))
            Assert.NotNull(Feat(swApp, "Cut-Extrude1"))
        End Using

        ' TempPath deletes the file, and the dialog does not create a log file that is missing.
        Dim missing As String = TempPath("missing.log")
        Using dlg As FtDmRenameDialog = ShowDialog(swApp, missing)
            Type(dlg, "dgvFeat", "Cut-Extrude1", "Sketch1")
            Click(dlg, "btnRename")
            Assert.False(File.Exists(missing))
        End Using
    End Sub
End Class
