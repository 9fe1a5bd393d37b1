Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the program reads here, made afresh for each test: the ini at /Valvano/Ec-Menu.ini, the key
''' file that ECCMD_KEY names and the outbox that MAPI_OUTBOX names, in a folder of its own that
''' stands as the install path. Message boxes are answered and their texts kept.
''' </summary>
Public MustInherit Class Sandbox
    Implements IDisposable

    Protected Const IniFile As String = "/Valvano/Ec-Menu.ini"
    Protected ReadOnly InstallPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Protected ReadOnly KeyFile As String = InstallPath & "key.txt"
    Protected ReadOnly Outbox As String = InstallPath & "outbox"

    Protected Sub New()
        Directory.CreateDirectory(Outbox)
        Environment.SetEnvironmentVariable("ECCMD_KEY", KeyFile)
        Environment.SetEnvironmentVariable("MAPI_OUTBOX", Outbox)
    End Sub

    Protected Sub WriteIni()
        Directory.CreateDirectory(Path.GetDirectoryName(IniFile))
        File.WriteAllText(IniFile, "[PERCORSI]" & vbLf & "PROGRAMMI=" & InstallPath & vbLf)
    End Sub

    Protected Sub WriteKey(ByVal user As String, Optional ByVal updates As Integer = 3)
        File.WriteAllText(KeyFile, "id=1234567890" & vbLf & "user=" & user & vbLf & "updates=" & updates & vbLf)
    End Sub

    ''' <summary>
    ''' Runs action, closing each message box that it shows; returns their texts as the boxes show them,
    ''' up to the first NUL. Mono's message box keeps its text in the field msgbox_text.
    ''' </summary>
    Protected Function Answering(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim textField As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each form As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                           If form.GetType() Is textField.DeclaringType Then
                                               texts.Add(CStr(textField.GetValue(form)).Split(vbNullChar)(0))
                                               form.Close()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(IniFile)
        Directory.Delete(InstallPath, True)
        Environment.SetEnvironmentVariable("ECCMD_KEY", Nothing)
        Environment.SetEnvironmentVariable("MAPI_OUTBOX", Nothing)
    End Sub
End Class
