Imports System.Diagnostics
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens parts in the SolidWorks stand-in, shows the add-in's dialog and answers the message boxes
''' and file dialogs that its buttons open, as a user would.
''' </summary>
Friend Module Driver
    Friend Const AddinKey As String = "Software\CKIT\BTKIT0010100SWCK2010"
    ''' <summary>The dialog's caption, which its message boxes carry.</summary>
    Friend Const Title As String = "フィーチャー名/寸法名一括変更|"

    Friend Function TempPath(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "NordaNia.Tests")
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        IO.File.Delete(file)
        Return file
    End Function

    ''' <summary>Writes a part file from its lines and opens it as the active document.</summary>
    Friend Function OpenPart(ByVal ParamArray lines As String()) As SldWorks
        Dim file As String = TempPath("Part1.part")
        IO.File.WriteAllLines(file, lines)
        Dim swApp As New SldWorks()
        swApp.OpenDoc(file)
        Return swApp
    End Function

    Friend Function Part(ByVal swApp As SldWorks) As PartDoc
        Return CType(swApp.ActiveDoc, PartDoc)
    End Function

    Friend Sub ClearAddinKey()
        Registry.CurrentUser.DeleteSubKeyTree(AddinKey, False)
    End Sub

    ''' <summary>Creates the dialog as SWFtDmRename does and shows it until its Shown handler has listed the part.</summary>
    Friend Function ShowDialog(ByVal swApp As SldWorks, Optional ByVal logFilePath As String = "") As FtDmRenameDialog
        Dim dlg As New FtDmRenameDialog(swApp, logFilePath)
        Dim shown As Boolean = False
        AddHandler dlg.Shown, Sub() shown = True
        dlg.Show()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until shown OrElse sw.ElapsedMilliseconds > 10000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return dlg
    End Function

    Friend Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Friend Function Column(ByVal dlg As Form, ByVal grid As String, Optional ByVal index As Integer = 0) As String()
        Return Find(Of DataGridView)(dlg, grid).Rows.Cast(Of DataGridViewRow)().Select(Function(row) CStr(row.Cells(index).Value)).ToArray()
    End Function

    ''' <summary>Types new names into the grid's second column, by the text of the first.</summary>
    Friend Sub Type(ByVal dlg As Form, ByVal grid As String, ByVal ParamArray oldNew As String())
        Dim rows = Find(Of DataGridView)(dlg, grid).Rows
        For Each row As DataGridViewRow In rows
            row.Cells(1).Value = Nothing
        Next
        For i As Integer = 0 To oldNew.Length - 1 Step 2
            Dim oldName As String = oldNew(i)
            rows.Cast(Of DataGridViewRow)().First(Function(row) CStr(row.Cells(0).Value).Trim() = oldName).Cells(1).Value = oldNew(i + 1)
        Next
    End Sub

    ''' <summary>Clicks a button of the dialog and returns the texts of the message boxes it shows.</summary>
    Friend Function Click(ByVal dlg As Form, ByVal button As String, Optional ByVal fileName As String = Nothing) As List(Of String)
        Return Answering(Sub() Find(Of Button)(dlg, button).PerformClick(), fileName)
    End Function

    ''' <summary>
    ''' Runs the action while a timer closes each message box, keeping "caption|text", and answers each
    ''' file dialog with the given file.
    ''' </summary>
    Friend Function Answering(ByVal action As Action, Optional ByVal fileName As String = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    Select Case form.GetType().FullName
                        Case "System.Windows.Forms.MessageBox+MessageBoxForm"
                            Dim text As Object = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
                            messages.Add(form.Text & "|" & CStr(text))
                            form.Close()
                        Case "System.Windows.Forms.CommonDialog+DialogForm"
                            For Each box As ComboBox In Descendants(form).OfType(Of ComboBox)()
                                box.Text = fileName
                            Next
                            Descendants(form).OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                    End Select
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return messages
    End Function

    Private Function Descendants(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function
End Module
