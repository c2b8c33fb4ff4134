Imports SolidWorks.Interop.sldworks

''' <summary>
''' Does SolidWorks' part for the add-in, with the stand-in from stubs/: opens a part, loads the
''' add-in, clicks the menu items named on the command line and unloads the add-in.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: mono Example.exe PART-FILE [item@menu ...]")
            Return 2
        End If

        Dim swApp As New SldWorks()
        swApp.OpenDoc(args(0))
        Console.WriteLine("Opened " & args(0) & " as the active document.")

        Dim addin As New SwAddin()
        If Not addin.ConnectToSW(swApp, 1) Then
            Console.WriteLine("The add-in did not load: ConnectToSW returned False.")
            Return 1
        End If
        Console.WriteLine("The add-in loaded.")

        For i As Integer = 1 To args.Length - 1
            If swApp.RunMenuItem(args(i)) Then
                Console.WriteLine("Ran " & args(i) & ".")
            Else
                Console.WriteLine("No menu item " & args(i) & ".")
            End If
        Next

        addin.DisconnectFromSW()
        Console.WriteLine("The add-in unloaded.")
        Return 0
    End Function
End Module
