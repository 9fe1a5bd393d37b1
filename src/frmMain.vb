' Sets up a form that reads the installation path from an INI file and works out a user string at
' load, then lets the operator export key data or apply a received update through the routines
' imported from modMain. The two public fields are filled once in the Load handler and then read
' by both button handlers, so Load must run first. The export button builds its target folder from
' the path, and the import button picks a .V2C file through OpenDlgFile. A .V2C file passed on the
' command line is applied straight away and the program ends without showing the form.
Imports HaspUpd.modMain

Public Class frmMain

    ''' <summary>
    ''' Either empty or the INI value trimmed to its returned length. It is joined directly to
    ''' folder and file names, with no separator added here.
    ''' </summary>
    Public gstrEcPath As String = ""
    ''' <summary>
    ''' Never empty after Load, because every fallback branch there assigns a non-empty value.
    ''' </summary>
    Public gstrUser As String = ""

    Private Sub cmdC2V_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdC2V.Click
        ' Both buttons are disabled so neither operation can start while one is running. Refresh
        ' repaints the status strip now, because the call below blocks the UI thread.
        Me.cmdC2V.Enabled = False
        Me.cmdV2C.Enabled = False
        Me.txtStato.Text = "Lettura informazioni della chiave per invio ad Valvano ..."
        Me.staMain.Refresh()

        HaspC2V(gstrUser, gstrEcPath & "Aggiornamenti")

        Me.cmdC2V.Enabled = True
        Me.cmdV2C.Enabled = True
        Me.txtStato.Text = ""
    End Sub

    Private Sub cmdV2C_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdV2C.Click
        Dim strFile As String = ""

        Me.cmdC2V.Enabled = False
        Me.cmdV2C.Enabled = False
        Me.txtStato.Text = "Elaborazione aggiornamento ricevuto da Valvano ..."
        Me.staMain.Refresh()

        ' The literal 1 goes to a ByRef Byte through a temporary, so the filter index that comes
        ' back is discarded. Cancel yields "", and nothing is applied.
        strFile = OpenDlgFile(Me, "Selezionare il V2C ricevuto da VALVANO", "V2C", gstrEcPath & "Aggiornamenti", "V2C file|*.V2C", "", 1)
        If strFile <> "" Then
            HaspV2C(strFile)
        End If

        Me.cmdC2V.Enabled = True
        Me.cmdV2C.Enabled = True
        Me.txtStato.Text = ""
    End Sub


    Public Function OpenDlgFile(ByRef frmCall As Object, ByVal vstrTitle As String, ByVal vstrExtension As String, ByVal vstrInitDir As String, ByVal vstrFilter As String, ByVal vstrNomeFileDef As String, ByRef rintSelFilter As Byte) As String
        ' ***************************************************************************
        ' Routine:  OpenDlgFile ()                          Ver. 1.3.13   10/10/2011
        '
        ' Scopo:    Visualizza form per apertura file
        '
        ' Interface:    frmCall             = Oggetto di chiamata (usare "Me")
        '               vstrTitle           = Titolo della maschera
        '               vstrExtension       = Estensione default
        '               vstrInitDir         = Path iniziale
        '               vstrFilter          = Elenco file visualizzabili
        '               vstrNomeFileDef     = Nome del file di default (senza path)
        '               rintSelFilter       = Indice del filtro selezionato (ByRef !!!)
        '
        ' Ritorna:      Nome del file selezionato (o "")
        ' ***************************************************************************
        Dim dlgOpen As New OpenFileDialog()

        ' Index 0 is raised to 1, the first filter pair. With "V2C file|*.V2C" there is only one
        ' pair, so the index stays at 1.
        If rintSelFilter < 1 Then
            rintSelFilter = 1
        End If

        dlgOpen.AddExtension = True
        dlgOpen.CheckFileExists = True
        dlgOpen.CheckPathExists = True
        dlgOpen.DefaultExt = vstrExtension
        dlgOpen.FileName = vstrNomeFileDef
        dlgOpen.Filter = vstrFilter
        dlgOpen.FilterIndex = rintSelFilter
        dlgOpen.InitialDirectory = vstrInitDir
        dlgOpen.Title = vstrTitle
        dlgOpen.Multiselect = False
        dlgOpen.ValidateNames = True

        ' Cancel resets the caller's index to 1. OK copies the chosen index back, and CByte throws
        ' an OverflowException above 255.
        If dlgOpen.ShowDialog(frmCall) <> DialogResult.OK Then
            rintSelFilter = 1
            Return ""
        Else
            rintSelFilter = CByte(dlgOpen.FilterIndex)
            Return dlgOpen.FileName
        End If
    End Function


    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lngRes As Integer
        Dim strFile As String

        ' Inizializza path Valvano (senza EC 2008)
        ' GetPrivateProfileString writes into a preallocated buffer, so 4096 spaces give it room;
        ' the return value counts the characters copied and is used to cut off the padding.
        gstrEcPath = Space(4096)
        lngRes = GetPrivateProfileString("PERCORSI", "PROGRAMMI", "", gstrEcPath, Len(gstrEcPath), Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "\Valvano\Ec-Menu.ini")
        ' A missing key or file returns 0 because the default is "", which leaves the path empty.
        If lngRes > 0 Then
            gstrEcPath = gstrEcPath.Substring(0, lngRes)
        Else
            gstrEcPath = ""
        End If

        'Legge Utente Hasp (aggiungendo "L" alla fine)
        Hwk(2, "2", "", "", "", "", gstrUser, "", False)
        ' In the fallback chain, a second lookup against Ec.lic gets "L" appended, for example
        ' "ABC" becomes "ABCL". "XXXXX" marks a failed lookup, and "ZZZZZ" marks a missing
        ' installation path.
        If gstrUser = "" Then
            If gstrEcPath.Length > 0 Then
                Hwk(6, gstrEcPath & "Ec.lic", "", "", "", gstrUser, "", "", False)
                If gstrUser = "" Then
                    gstrUser = "XXXXX"
                Else
                    gstrUser = gstrUser & "L"
                End If
            Else
                gstrUser = "ZZZZZ"
            End If
        End If
        Me.txtStato.Text = "Utente : " & gstrUser & " - Installazione : " & gstrEcPath

        If My.Application.CommandLineArgs.Count > 0 Then
            ' ToUpper makes the match case-insensitive, so "file.v2c" is accepted. Only the first
            ' argument is checked.
            If My.Application.CommandLineArgs.Item(0).ToUpper.EndsWith(".V2C") Then
                strFile = My.Application.CommandLineArgs.Item(0)
                HaspV2C(strFile)
                End
            End If
        End If

    End Sub
End Class
