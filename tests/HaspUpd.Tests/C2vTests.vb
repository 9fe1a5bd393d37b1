Imports System.Text.RegularExpressions

''' <summary>The licence-update request: the form's first button, and HaspC2V as the form calls it.</summary>
Public Class C2vTests
    Inherits Sandbox

    ''' <summary>
    ''' Requests is the install path plus "Aggiornamenti". No separator is needed because
    ''' InstallPath ends in "/".
    ''' </summary>
    Private ReadOnly Requests As String = InstallPath & "Aggiornamenti"

    <Fact>
    Public Sub ButtonSavesKeyInfoAndMailsIt()
        WriteKey("ROSSI01")
        WriteIni()

        Dim messages As List(Of String)
        Using form As New frmMain()
            form.Show()
            ' The click runs inside Answering, which closes and records any message box. An empty
            ' list then means the request was saved and mailed with no message shown.
            messages = Answering(AddressOf form.cmdC2V.PerformClick)
        End Using

        Assert.Empty(messages)
        Dim request As String = Assert.Single(Directory.GetFiles(Requests))
        ' The file name joins the key's user and id, then an 8-digit and a 4-digit group, then a
        ' fixed ending. Only the digit counts are checked, not their values.
        Assert.Matches("^ROSSI01_1234567890_\d{8}_\d{4}HL_UsToEc\.C2V$", Path.GetFileName(request))
        Dim c2v As String = File.ReadAllText(request)
        Assert.Contains("id=""1234567890""", c2v)
        Dim mail As String = File.ReadAllText(Assert.Single(Directory.GetFiles(Outbox)))
        Assert.Contains("filename=""" & Path.GetFileName(request) & """", mail)
        ' The regex removes each CRLF that is followed by a base64 character. This joins the split
        ' lines so the whole encoded request can be found as one string.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(c2v)), Regex.Replace(mail, "\r\n(?=[A-Za-z0-9+/=])", ""))
    End Sub

    <Fact>
    Public Sub NoKeyShowsItsErrorAndWritesNothing()
        ' No WriteKey call here, so the file that ECCMD_KEY names does not exist.
        Dim messages As List(Of String) = Answering(Sub() HaspC2V("ROSSI01", Requests))

        Assert.Equal({"Chiave non trovata"}, messages)
        ' The folder is absent, which shows HaspC2V stops before creating it.
        Assert.False(Directory.Exists(Requests))
    End Sub

    <Fact>
    Public Sub NoMailClientNamesTheFileToSendByHand()
        WriteKey("ROSSI01")
        ' Clearing MAPI_OUTBOX leaves the mail step nowhere to deliver, and the first expected
        ' message reports MAPISendMail error 2.
        Environment.SetEnvironmentVariable("MAPI_OUTBOX", Nothing)

        Dim messages As List(Of String) = Answering(Sub() HaspC2V("ROSSI01", Requests))

        Dim request As String = Path.GetFileName(Assert.Single(Directory.GetFiles(Requests)))
        ' A second box names the address and the request's full path after a vbCr. The path is
        ' joined with "\" even though InstallPath uses "/".
        Assert.Equal({"MAPISendMail failed: error number 2", "Inviare e-mail a 'license@vendor.example' allegando il file : " & vbCr & Requests & "\" & request}, messages)
    End Sub
End Class
