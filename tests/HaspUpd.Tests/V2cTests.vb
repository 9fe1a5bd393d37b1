Imports System.Diagnostics

''' <summary>Applying a received update: HaspV2C as the form calls it, and the command-line start.</summary>
Public Class V2cTests
    Inherits Sandbox

    ''' <summary>
    ''' Both names carry the user and key id that the constructor writes, so the update matches the
    ''' key.
    ''' </summary>
    Private ReadOnly Update As String = InstallPath & "ROSSI01_1234567890_UsToEc.V2C"
    Private ReadOnly Ack As String = InstallPath & "ROSSI01_1234567890_AckToEc.C2V"

    Public Sub New()
        ' Each test starts from 3 updates, so a successful apply shows as 4 in the acknowledgement
        ' and in the key.
        WriteKey("ROSSI01", 3)
    End Sub

    <Fact>
    Public Sub UpdateForTheKeyIsAppliedAndAcknowledged()
        File.WriteAllText(Update, "<v2c><key><info id=""1234567890""/></key></v2c>")

        Dim messages As List(Of String) = Answering(Sub() HaspV2C(Update))

        Assert.Equal({"Ricevuto il file : " & Update & " e creato Ack"}, messages)
        Assert.Contains("updates=""4""", File.ReadAllText(Ack))
        Assert.Contains("updates=4", File.ReadAllText(KeyFile))
    End Sub

    <Fact>
    Public Sub UpdateForAnotherKeyShowsItsErrorAndChangesNothing()
        ' Id 999 is not the key's 1234567890.
        File.WriteAllText(Update, "<v2c><key><info id=""999""/></key></v2c>")
        ' This keeps the key text to show a rejected update leaves it unchanged.
        Dim key As String = File.ReadAllText(KeyFile)

        Dim messages As List(Of String) = Answering(Sub() HaspV2C(Update))

        Assert.Equal({"Aggiornamento per un'altra chiave"}, messages)
        Assert.False(File.Exists(Ack))
        Assert.Equal(key, File.ReadAllText(KeyFile))
    End Sub

    <Fact>
    Public Sub CommandLineAppliesTheFileAndEnds()
        File.WriteAllText(Update, "<v2c><key><info id=""1234567890""/></key></v2c>")

        ' This starts a separate mono process with the update path as its only argument, to test
        ' the command-line start.
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(frmMain).Assembly.Location & """ """ & Update & """") With {.UseShellExecute = False})
            ' The final message box is answered once the acknowledgement is written.
            For attempt As Integer = 1 To 60
                ' Up to 60 waits of 500 ms, about 30 seconds.
                If program.WaitForExit(500) Then Exit For
                ' Once Ack exists, xdotool presses Return to close the final message box, which
                ' lets the process end.
                If File.Exists(Ack) Then Process.Start("xdotool", "key Return").WaitForExit()
            Next
            Dim ended As Boolean = program.HasExited
            ' The exit state is recorded before the kill, so a hung run still fails the assertion.
            If Not ended Then program.Kill()
            Assert.True(ended)
        End Using
        Assert.Contains("updates=""4""", File.ReadAllText(Ack))
        Assert.Contains("updates=4", File.ReadAllText(KeyFile))
    End Sub
End Class
