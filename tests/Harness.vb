Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Web.Script.Serialization
Imports Microsoft.Win32

' Runs form code on its own STA thread and answers the modal dialogs it opens: a message box is
' recorded and closed with its first button; any other dialog goes to OnDialog.
Public Class Desktop
    Public ReadOnly Messages As New List(Of String)
    Public OnDialog As Action(Of Form)
    Private ReadOnly handled As New HashSet(Of Form)
    Private answering As Boolean

    Public Sub Run(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Dim timer As New Windows.Forms.Timer With {.Interval = 50}
                                 AddHandler timer.Tick, AddressOf Answer
                                 timer.Start()
                                 Try
                                     body()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                                 timer.Stop()
                                 For Each form As Form In Application.OpenForms.Cast(Of Form).ToList
                                     form.Dispose()
                                 Next
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString, failure)
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        ' Answers are given at each tick until the dialog closes: one given as it opens may be lost.
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList
            If Not form.Modal OrElse Not form.Visible Then Continue For
            If form.GetType.Name = "MessageBoxForm" Then
                Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                If handled.Add(form) Then Messages.Add(CStr(form.GetType.GetField("msgbox_text", flags).GetValue(form)))
                CType(form.GetType.GetField("buttons", flags).GetValue(form), Button())(0).PerformClick()
            ElseIf Not answering Then
                answering = True
                OnDialog(form)
                answering = False
            End If
        Next
    End Sub
End Class

' The DMS stand-in (stubs/DmsServer) started as its own process on a free port with the given data.
Public Class DmsStub
    Implements IDisposable
    Public ReadOnly Url As String
    Private ReadOnly server As Process
    Private ReadOnly dataFile As String = Path.GetTempFileName
    Private ReadOnly json As New JavaScriptSerializer

    Public Sub New(ByVal data As String)
        File.WriteAllText(dataFile, data)
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DmsServer.exe")
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & " """ & dataFile & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        Url = "http://127.0.0.1:" & port
    End Sub

    ' GET on the customer's endpoint, e.g. "/libraries/ACTIVE/users?alias=JSMITH", as wsadmin.
    Public Function [Get](ByVal endpoint As String) As Object
        Using client As New WebClient
            client.Headers("Content-Type") = "application/x-www-form-urlencoded"
            Dim token As Object = json.DeserializeObject(client.UploadString(Url & "/auth/oauth2/token", "username=wsadmin&password=Secret-Pass1&grant_type=password"))
            client.Headers("X-Auth-Token") = CStr(token("access_token"))
            Return json.DeserializeObject(client.DownloadString(Url & "/work/api/v2/customers/7" & endpoint))("data")
        End Using
    End Function

    ' The user, or with kind "groups" the group, whose ID is id; the server's alias search also gives IDs that begin with it.
    Public Function User(ByVal library As String, ByVal id As String, Optional ByVal kind As String = "users") As Dictionary(Of String, Object)
        Dim found As Object() = [Get]("/libraries/" & library & "/" & kind & "?alias=" & Uri.EscapeDataString(id))
        Return found.Cast(Of Dictionary(Of String, Object)).FirstOrDefault(Function(item) CStr(item("id")) = id)
    End Function

    Public Function Members(ByVal library As String, ByVal group As String) As List(Of String)
        Return CType([Get]("/libraries/" & library & "/groups/" & group & "/members"), Object()).Select(Function(m) CStr(m("id"))).OrderBy(Function(id) id).ToList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        File.Delete(dataFile)
    End Sub
End Class

' The settings key that both parts use, cleared before and after each test, and a directory of
' LDIF files for the Active Directory stand-in.
Public MustInherit Class RegistryTest
    Implements IDisposable
    Public Const Key As String = "HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService"
    Protected ReadOnly Directory As String = Path.Combine(Path.GetTempPath, "adsync-tests-" & Guid.NewGuid.ToString("N"))

    Protected Sub New()
        Registry.LocalMachine.DeleteSubKeyTree("Software\TorneFen", False)
        IO.Directory.CreateDirectory(Directory)
        Environment.SetEnvironmentVariable("AD_STUB_DIRECTORY", Directory)
    End Sub

    Protected Sub WriteDirectory(ByVal server As String, ByVal ldif As String)
        File.WriteAllText(Path.Combine(Directory, server & ".ldif"), ldif)
    End Sub

    Protected Shared Sub SetValues(ByVal subKey As String, ByVal ParamArray nameValues As String())
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            Registry.SetValue(Key & subKey, nameValues(i), nameValues(i + 1))
        Next
    End Sub

    Protected Shared Function Base64(ByVal text As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
    End Function

    ' A password as the manager now stores it: protected for this machine, then in base64.
    Protected Shared Function Protect(ByVal text As String) As String
        Return Convert.ToBase64String(ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(text), Nothing, DataProtectionScope.LocalMachine))
    End Function

    Protected Shared Function Unprotect(ByVal stored As String) As String
        Return System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(stored), Nothing, DataProtectionScope.LocalMachine))
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("Software\TorneFen", False)
        IO.Directory.Delete(Directory, True)
    End Sub
End Class

Public Module Members
    ' Raises the Click of a button or menu item, as a user's click does, whether or not its tab is shown.
    Public Sub Press(ByVal control As Object)
        CallPrivate(control, "OnClick", EventArgs.Empty)
    End Sub

    ' Calls a member that the class keeps private, as its event wiring or the service host would.
    Public Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args As Object()) As Object
        Return target.GetType.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Public Function PrivateField(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Public Sub SetPrivateField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub
End Module
