''' <summary>The window's status line, as frmMain_Load makes it from the key, the ini and Ec.lic.</summary>
Public Class FormLoadTests
    Inherits Sandbox

    ''' <summary>
    ''' A user in the key wins. With an empty key user, Ec.lic's user line gives the name plus "L",
    ''' and a serial line gives "XXXXX". Without the ini, the name is "ZZZZZ" and the install path
    ''' is empty.
    ''' </summary>
    <Theory>
    <InlineData("ROSSI01", True, Nothing, "ROSSI01")>
    <InlineData("", True, "user=BIANCHI", "BIANCHIL")>
    <InlineData("", True, "serial=42", "XXXXX")>
    <InlineData("", False, Nothing, "ZZZZZ")>
    Public Sub StatusLineNamesUserAndInstallPath(ByVal keyUser As String, ByVal withIni As Boolean, ByVal ecLic As String, ByVal user As String)
        WriteKey(keyUser)
        If withIni Then WriteIni()
        If ecLic IsNot Nothing Then File.WriteAllText(InstallPath & "Ec.lic", ecLic & vbLf)

        Using form As New frmMain()
            form.Show()
            Assert.Equal("Utente : " & user & " - Installazione : " & If(withIni, InstallPath, ""), form.txtStato.Text)
        End Using
    End Sub
End Class
