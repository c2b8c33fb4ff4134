' On click, stores the current local time in registry value "03" and the checkbox state as "1" or
' "0" in "04", then closes the form.
Imports Microsoft.Win32

Public Class FTimeCheck

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim regkey As RegistryKey
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
        regkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
        If Ck_KeIZoku.Checked = True Then
            regkey.SetValue("04", "1")
        Else
            regkey.SetValue("04", "0")
        End If
        Me.Close()
    End Sub

End Class
