' Produces an outgoing key file through a native command library, mails it through Simple MAPI,
' and applies a received update file. HaspC2V asks the library (operation 12) for an XML text,
' saves it under a name built from the user, the id in that XML and the current time, then hands
' it to MailTo, which opens a mail dialog with the file attached. HaspV2C passes a received file's
' whole text to operation 13 and saves any acknowledgement returned next to it. Both native calls
' go through the public Hwk wrapper, which prepares output buffers and trims the results;
' HaspError maps numeric statuses to messages.
Imports System.Xml

Module modMain

  Private Const MAPI_LOGON_UI As Integer = &H1
  ''' <summary>
  ''' Passed as the MAPISendMail flag so that the mail client shows its compose dialog instead of
  ''' sending silently.
  ''' </summary>
  Private Const MAPI_DIALOG As Integer = &H8

  Private Const MAPI_ORIG As Integer = 0
  ''' <summary>
  ''' Recipient class written into MapiRecipDesc.recipClass; MailTo uses MAPI_TO for its single
  ''' recipient.
  ''' </summary>
  Private Const MAPI_TO As Integer = 1
  Private Const MAPI_CC As Integer = 2
  Private Const MAPI_BCC As Integer = 3

  ''' <summary>
  ''' Mirrors the native Simple MAPI message layout field by field, so the order and types must not
  ''' change. It is a Class rather than a Structure, so passing it ByVal hands MAPISendMail a
  ''' pointer to the marshalled copy, which is what the native signature takes.
  ''' </summary>
  <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
   Private Class MapiMessage
    Public reserved As Integer
    Public subject As String
    Public noteText As String
    Public messageType As String
    Public dateReceived As String
    Public conversationID As String
    Public flags As Integer
    ''' <summary>
    ''' Left as IntPtr.Zero by MailTo, so no explicit sender is supplied.
    ''' </summary>
    Public originator As IntPtr
    Public recipCount As Integer
    ''' <summary>
    ''' Points to unmanaged memory holding recipCount MapiRecipDesc entries; MailTo allocates and
    ''' frees it.
    ''' </summary>
    Public recips As IntPtr
    Public fileCount As Integer
    ''' <summary>
    ''' Points to unmanaged memory holding fileCount MapiFileDesc entries, managed the same way as
    ''' recips.
    ''' </summary>
    Public files As IntPtr
  End Class

  <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
   Private Class MapiFileDesc

    Public reserved As Integer
    Public flags As Integer
    ''' <summary>
    ''' MailTo sets this to -1, which under Simple MAPI means the attachment is not placed at a
    ''' character position in the body text.
    ''' </summary>
    Public position As Integer
    Public path As String
    Public name As String
    Public type As IntPtr

  End Class

  <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
  Private Class MapiRecipDesc

    Public reserved As Integer
    Public recipClass As Integer
    Public name As String
    Public address As String
    Public eIDSize As Integer
    Public entryID As IntPtr

  End Class

  ''' <summary>
  ''' Win32 INI reader: the caller must pass lpReturnedString already filled to nSize characters,
  ''' and the return value is the number of characters copied into it.
  ''' </summary>
  Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

  ''' <summary>
  ''' Raw native entry point. Every string, including the four outputs and the error text, is passed
  ''' as a String, and the wrapper below sizes those outputs before calling it.
  ''' </summary>
  Private Declare Function Hwk Lib "EcCmd.dll" Alias "SendCmd" (ByVal vlngOp As Integer, ByVal vstrPin1 As String, ByVal vstrPin2 As String, ByVal vstrPin3 As String, ByVal vstrPin4 As String, ByVal vstrPout1 As String, ByVal vstrPout2 As String, ByVal vstrPout3 As String, ByVal vstrMerr As String) As Short

  Private Declare Function MAPISendMail Lib "MAPI32.DLL" (ByVal sess As IntPtr, ByVal hwnd As IntPtr, ByVal message As MapiMessage, ByVal flg As Integer, ByVal rsv As Integer) As Integer

  ''' <summary>
  ''' Wraps the native call: it presizes the output strings, calls the library, cuts each result at
  ''' its first null character and shows the native error text for serious failures. vblnNoMsg only
  ''' silences that message; the status is still returned.
  ''' </summary>
  Public Function Hwk(ByVal vlngOp As Integer, ByVal vstrPin1 As String, ByVal vstrPin2 As String, ByVal vstrPin3 As String, ByVal vstrPin4 As String, ByRef rstrPout1 As String, ByRef rstrPout2 As String, ByRef rstrPout3 As String, Optional ByVal vblnNoMsg As Boolean = False) As Short

    Dim lintStat As Short
    Dim lstrMerr As String

    ' The first output gets 16384 characters because HaspC2V parses it as a full XML document; the
    ' other outputs and the error text get 255 each.
    rstrPout1 = Space(16384) : rstrPout2 = Space(255) : rstrPout3 = Space(255)
    lstrMerr = Space(255)
    ' Nine arguments with a String in last place match the private native declaration and not this
    ' wrapper's optional Boolean, so this line calls the library and does not recurse.
    lintStat = Hwk(vlngOp, vstrPin1, vstrPin2, vstrPin3, vstrPin4, rstrPout1, rstrPout2, rstrPout3, lstrMerr)
    rstrPout1 = NullTrim(rstrPout1) : rstrPout2 = NullTrim(rstrPout2) : rstrPout3 = NullTrim(rstrPout3)
    ' Only statuses below -1 raise a message, and vblnNoMsg suppresses even that. Statuses 0, -1
    ' and positive ones return silently, so callers must check the result.
    If lintStat < -1 And Not vblnNoMsg Then Msg(lstrMerr)

    Hwk = lintStat

  End Function

  Private Sub Msg(ByVal vstrMess As String)
    MsgBox(vstrMess, MsgBoxStyle.Critical)

  End Sub


  ''' <summary>
  ''' Trims spaces first and then cuts at the first null. For example, "ABC" &amp; vbNullChar &amp;
  ''' "   " trims to "ABC" &amp; vbNullChar and then becomes "ABC". Spaces that sit just before the
  ''' null stay in the result.
  ''' </summary>
  Private Function NullTrim(ByVal vstrText As String) As String
    On Error Resume Next
    vstrText = Trim(vstrText)
    If InStr(vstrText, vbNullChar) > 0 Then
      NullTrim = Left(vstrText, InStr(vstrText, vbNullChar) - 1)
    Else
      NullTrim = vstrText
    End If
  End Function

  Public Sub HaspC2V(ByVal vstrUser As String, ByVal vstrPath As String)

    Dim lclsStrw As System.IO.StreamWriter
    Dim lstrOut As String = ""
    Dim lintStat As Short
    Dim lstrFileVer1 As String = "", lstrFileVer2 As String = ""
    Dim xml As New XmlDocument


    ' Nothing equals zero for the Keys enum, so lblnHL is True when Ctrl is not held. Holding Ctrl
    ' sends "1" instead of "0" to the library and puts "SL" rather than "HL" in the file name.
    Dim lblnHL As Boolean = (Control.ModifierKeys And Keys.Control) = Nothing
    Dim lstrNameDev, lstrDevNumber As String
    lintStat = Hwk(12, IIf(lblnHL = True, "0", "1"), "", "", "", lstrOut, lstrFileVer1, lstrFileVer2)

    ' Any nonzero status ends the routine without writing a file; only statuses below -1 have
    ' already shown a message.
    If lintStat <> 0 Then Exit Sub

    xml.LoadXml(lstrOut)
    ' Reads the id attribute of the first grandchild of the root element. A missing node or
    ' attribute raises an exception here, before any folder or file is created.
    lstrDevNumber = xml.DocumentElement.ChildNodes(0).ChildNodes(0).Attributes("id").Value

    'creazione cartella utente
    If System.IO.Directory.Exists(vstrPath) = False Then MkDir(vstrPath)

    'creazione file c2v
    lstrNameDev = vstrPath & "\" & vstrUser & "_" & lstrDevNumber & Format(Now, "_yyyyMMdd_HHmm") & IIf(lblnHL = True, "HL", "SL") & "_UsToEc.C2V"
    lclsStrw = New System.IO.StreamWriter(lstrNameDev)
    lclsStrw.Write(lstrOut)
    lclsStrw.Close()

    If System.IO.File.Exists(lstrNameDev) Then
      ' MailTo also returns False when the user cancels the dialog, so a cancel shows this
      ' manual-send instruction as well.
      If MailTo(lstrNameDev, vstrUser) = False Then MsgBox("Inviare e-mail a 'license@vendor.example' allegando il file : " & vbCr & lstrNameDev)
    End If

  End Sub

  Public Sub HaspV2C(ByVal vstrPathFileV2C As String)
    Dim lclsSw As System.IO.StreamWriter, lclsSr As System.IO.StreamReader
    Dim lintStat As Short
    Dim lstrFileVer1 As String = "", lstrFileVerAck As String = ""


    ' Reads the whole update file as text; a missing file raises an exception that this routine
    ' does not catch.
    lclsSr = New System.IO.StreamReader(vstrPathFileV2C)
    lstrFileVer1 = lclsSr.ReadToEnd() : lclsSr.Close()


    lintStat = Hwk(13, lstrFileVer1, "", "", "", lstrFileVerAck, "", "")

    If lintStat <> 0 Then Exit Sub

    If Trim(lstrFileVerAck).Length > 0 Then
      ' Drops the last 10 characters and appends "AckToEc.C2V". For example, "D:\K\U1_UsToEc.V2C"
      ' becomes "D:\K\U1_AckToEc.C2V". The path must be at least 10 characters long, or Mid
      ' receives a negative length.
      lclsSw = New System.IO.StreamWriter(Mid(vstrPathFileV2C, 1, vstrPathFileV2C.Length - 10) & "AckToEc.C2V")
      lclsSw.Write(lstrFileVerAck)
      lclsSw.Close()
      MsgBox("Ricevuto il file : " & vstrPathFileV2C & " e creato Ack")
    Else
      MsgBox("Ricevuto il file : " & vstrPathFileV2C)
    End If

  End Sub

  ''' <summary>
  ''' Shows one critical message box for a nonzero status. Code 7 gives "HaspUpd - Container not
  ''' found (haspStatusContainerNotFound). (7)". Status 0 returns before any message appears.
  ''' </summary>
  Private Sub HaspError(ByVal vintStatus As Integer)
    Dim lstrMsg As String = ""
    Select Case vintStatus
      Case 0 : Exit Sub
      Case 1 : lstrMsg = "Invalid memory address (haspStatusInvalidAddress)"
      Case 2 : lstrMsg = "Unknown/invalid feature id option (haspStatusInvalidFeature)"
      Case 3 : lstrMsg = "Memory allocation failed (haspStatusEnoughMemory)"
      Case 4 : lstrMsg = "Too many open features (haspStatusManyOpenFeatures)"
      Case 5 : lstrMsg = "Feature access denied (haspStatusAccessDenied)"
      Case 6 : lstrMsg = "Incompatible feature (haspStatusIncompatibleFeature)"
      Case 7 : lstrMsg = "Container not found (haspStatusContainerNotFound)"
      Case 8 : lstrMsg = "En-/decryption length too short (haspStatusBufferTooShort)"
      Case 9 : lstrMsg = "Invalid handle (haspStatusInvalidHandle)"
      Case 10 : lstrMsg = "Invalid file id / memory descriptor (haspStatusInvalidFile)"
      Case 11 : lstrMsg = "Driver or support daemon version too old (haspStatusDriverTooOld)"
      Case 12 : lstrMsg = "Real time support not available (haspStatusNoTime)"
      Case 13 : lstrMsg = "Generic error from host system call (haspStatusSystemError)"
      Case 14 : lstrMsg = "Chiave non trovata"
      Case 15 : lstrMsg = "Unrecognized info format (haspStatusInvalidFormat)"
      Case 16 : lstrMsg = "Request not supported (haspStatusRequestNotSupported)"
      Case 17 : lstrMsg = "Invalid update object (haspStatusInvalidUpdateObject)"
      Case 18 : lstrMsg = "Key with requested id was not found (haspStatusKeyIdNotFound)"
      Case 19 : lstrMsg = "Update data consistency check failed (haspStatusInvalidUpdateData)"
      Case 20 : lstrMsg = "Update not supported by this key (haspStatusUpdateNotSupported)"
      Case 21 : lstrMsg = "Update counter mismatch (haspStatusInvalidUpdateCounter)"
      Case 22 : lstrMsg = "Invalid vendor code (haspStatusInvalidVendorCode)"
      Case 23 : lstrMsg = "Requested encryption algorithm not supported (haspStatusEncryptionNotSupported)"
      Case 24 : lstrMsg = "Invalid date / time (haspStatusInvalidTime)"
      Case 25 : lstrMsg = "Clock out of power (haspStatusNoBatteryPower)"
      Case 26 : lstrMsg = "Update requested ack., but no area to return it (haspStatusUpdateNoACK)"
      Case 27 : lstrMsg = "Rilevata connessione remota"
      Case 28 : lstrMsg = "Feature type not implemented (haspStatusFeatureNotImplemented)"
      Case 29 : lstrMsg = "Unknown algorithm (haspStatusUnknownAlgorithm)"
      Case 30 : lstrMsg = "Signature check failed (haspStatusInvalidSignature)"
      Case 31 : lstrMsg = "Feature not found (haspStatusFeatureNotFound)"
      Case 32 : lstrMsg = "Trace log is not enabled (haspStatusNoLog)"
      Case 33 : lstrMsg = "Driver non installato"
      Case 34 : lstrMsg = "Vendor code unknown to API library (run apigen to make it known)"
      Case 35 : lstrMsg = "Invalid XML spec"
      Case 36 : lstrMsg = "Invalid XML scope"
      Case 37 : lstrMsg = "Troppe chiavi connesse"
      Case 38 : lstrMsg = "Troppi utenti connessi"
      Case 39 : lstrMsg = "Broken session"
      Case 40 : lstrMsg = "Driver non installato, comunicazione interrotta"
      Case 41 : lstrMsg = "Prodotto scaduto"
      Case 42 : lstrMsg = "HASP LM version too old"
      Case 43 : lstrMsg = "HASP SL secure storage I/O error or USB request error"
      Case 44 : lstrMsg = "Update installation not allowed"
      Case 45 : lstrMsg = "System time has been tampered"
      Case 46 : lstrMsg = "Secure channel communication error"
      Case 47 : lstrMsg = "Secure storage contains garbage"
      Case 48 : lstrMsg = "Libreria Hasp Valvano non trovata"
      Case 49 : lstrMsg = "Libreria Hasp Valvano non caricata"
      Case 50 : lstrMsg = "No feature matching scope found"
      Case 51 : lstrMsg = "Rilevata macchina virtuale"
      Case 52 : lstrMsg = "HASP update incompatible with this hardware; HASP key is locked to other hardware"
      Case 53 : lstrMsg = "Login denied because of user restrictions"
      Case 54 : lstrMsg = "Aggiornamento già installato"
      Case 55 : lstrMsg = "Un altro Aggiornamento deve essere installato prima"
      Case 56 : lstrMsg = "Vendor library version too old"
      Case 57 : lstrMsg = "Upload via ACC failed, e.g. because of illegal format"
      Case 58 : lstrMsg = "Invalid XML ""recipient"" parameter"
      Case 59 : lstrMsg = "Invalid XML ""action"" parameter"
      Case 60 : lstrMsg = "scope does not specify a unique Product"
      Case 61 : lstrMsg = "Invalid Product information"
      Case 62 : lstrMsg = "Unknown recipient, update can only be applied to to recipent specified in hasp_detach() and not to this computer"
      Case 63 : lstrMsg = "Invalid duration"
      Case 400 : lstrMsg = "Libreria API DLL non trovata"
      Case 401 : lstrMsg = "The found and assigned API dynamic library could not verified"
      Case 500 : lstrMsg = "Calling invalid object (haspStatusInvalidObject)"
      Case 501 : lstrMsg = "A parameter is invalid (haspStatusInvalidParameter)"
      Case 502 : lstrMsg = "Already logged in (haspStatusAlreadyLoggedIn)"
      Case 503 : lstrMsg = "Already logged out (haspStatusAlreadyLoggedOut)"
      Case 525 : lstrMsg = "Unable to excecute/complete the operation (haspStatusOperationFailed)"
      Case 600 : lstrMsg = "No classic memory extension block available (haspStatusNoExtensionBlock)"
      Case 650 : lstrMsg = "Invalid port type (haspStatusInvalidPortType)"
      Case 651 : lstrMsg = "Invalid port (haspStatusInvalidPort)"
      Case 698 : lstrMsg = "Capability isn't available (haspStatusNotImplemented)"
      Case 699 : lstrMsg = "Internal API error (haspStatusInternalError)"

    End Select

    ' Any status without a Case above, such as 64 or a negative value, gets this generic text, and
    ' the number is still appended.
    If Len(lstrMsg) = 0 Then lstrMsg = "Errore chiave, rivolgersi all'assistenza"

    MsgBox("HaspUpd - " & lstrMsg & ". (" & vintStatus & ")", vbCritical)
  End Sub

  ''' <summary>
  ''' Returns True only when MAPISendMail reports 0. A cancel (1) returns False without a message,
  ''' larger codes show a message box, and an exception shows its message and returns the default
  ''' False.
  ''' </summary>
  Private Function MailTo(ByVal vstrAttach As String, ByVal vstrUsrCode As String) As Boolean

    Dim lmessage As New MapiMessage()
    Dim lrecipient As MapiRecipDesc
    Dim lfileDescription As MapiFileDesc
    Dim lintError As Integer
    Dim llngSize As Integer

    lmessage.subject = "Utente Valvano: " & vstrUsrCode & " - Invio file per aggiornamento chiave HASP"
    lmessage.noteText = "In allegato il file per procedere all'aggiornamento della chiave HASP." & vbCrLf & vbCrLf &
                        "Cordiali Saluti" & vbCrLf & "..."

    Try
      lmessage.recipCount = 1
      ' Only one recipient is sent, so one unmanaged element of exactly the marshalled
      ' MapiRecipDesc size is allocated.
      llngSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(MapiRecipDesc))
      lmessage.recips = System.Runtime.InteropServices.Marshal.AllocHGlobal(llngSize)

      lrecipient = New MapiRecipDesc()
      lrecipient.recipClass = MAPI_TO
      lrecipient.name = "license@vendor.example"
      ' The false argument is used because the memory is newly allocated and holds no earlier
      ' structure whose strings would need freeing.
      System.Runtime.InteropServices.Marshal.StructureToPtr(lrecipient, lmessage.recips, False)

      lmessage.fileCount = 1
      llngSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(MapiFileDesc))
      lmessage.files = System.Runtime.InteropServices.Marshal.AllocHGlobal(llngSize)

      lfileDescription = New MapiFileDesc()
      lfileDescription.position = -1
      lfileDescription.name = System.IO.Path.GetFileName(vstrAttach)
      lfileDescription.path = vstrAttach
      System.Runtime.InteropServices.Marshal.StructureToPtr(lfileDescription, lmessage.files, False)

      '0=success, 1=user cancel, 2=late cancel(?), 13=user abort
      lintError = MAPISendMail(IntPtr.Zero, IntPtr.Zero, lmessage, MAPI_DIALOG, 0)
      If lintError > 1 Then MessageBox.Show("MAPISendMail failed: error number " & lintError, "MailTo")

      MailTo = lintError = 0
    Catch ex As Exception
      MessageBox.Show(ex.Message, "MailTo")
    Finally
      ' DestroyStructure frees the strings StructureToPtr allocated, so it must run before
      ' FreeHGlobal. Both also run when the mail call throws.
      System.Runtime.InteropServices.Marshal.DestroyStructure(lmessage.recips, GetType(MapiRecipDesc))
      System.Runtime.InteropServices.Marshal.FreeHGlobal(lmessage.recips)
      System.Runtime.InteropServices.Marshal.DestroyStructure(lmessage.files, GetType(MapiFileDesc))
      System.Runtime.InteropServices.Marshal.FreeHGlobal(lmessage.files)
    End Try

  End Function

End Module
