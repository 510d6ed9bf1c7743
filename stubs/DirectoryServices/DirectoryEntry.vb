' Stand-in for Active Directory: the System.DirectoryServices members that the manager and the
' service call, reading a directory from LDIF files instead of a domain controller.
' LDAP://<server>[/<DN>] reads <server>.ldif in the folder named by the environment variable
' AD_STUB_DIRECTORY; a server with no file fails as an unreachable server would.
Imports System.Runtime.InteropServices

Public Class DirectoryEntry
    Private ReadOnly server As String
    Private ReadOnly dn As String
    Private entry As LdifEntry

    Public Sub New(ByVal path As String)
        Dim rest As String = path.Substring(path.IndexOf("://") + 3)
        Dim slash As Integer = rest.IndexOf("/")
        If slash < 0 Then
            server = rest
            dn = ""
        Else
            server = rest.Substring(0, slash)
            dn = rest.Substring(slash + 1)
        End If
    End Sub

    ' Takes one of the objects that Invoke("members", Nothing) yields.
    Public Sub New(ByVal adsObject As Object)
        Me.New(CType(adsObject, DirectoryEntry).Path)
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return "LDAP://" & server & If(dn = "", "", "/" & dn)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Bound.Dn.Split(","c)(0)
        End Get
    End Property

    Public ReadOnly Property SchemaClassName As String
        Get
            Dim classes As PropertyValueCollection = Bound.Properties("objectClass")
            Return If(classes.Count = 0, "", CStr(classes(classes.Count - 1)))
        End Get
    End Property

    Public ReadOnly Property Properties As PropertyCollection
        Get
            Return Bound.Properties
        End Get
    End Property

    Public Sub RefreshCache()
        entry = Nothing
        entry = Bound
    End Sub

    ' Only "members": the entries that the group's member attribute names.
    Public Function Invoke(ByVal methodName As String, ByVal ParamArray args As Object()) As Object
        If Not methodName.Equals("members", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException(methodName)
        End If
        Dim directory As List(Of LdifEntry) = LdifEntry.Load(server)
        Dim members As New List(Of DirectoryEntry)
        For Each member As Object In Bound.Properties("member")
            If LdifEntry.Find(directory, CStr(member)) IsNot Nothing Then
                members.Add(New DirectoryEntry("LDAP://" & server & "/" & CStr(member)))
            End If
        Next
        Return members
    End Function

    ' Drops the entry read from the directory; it is read again if the object is used after.
    Public Sub Dispose()
        entry = Nothing
    End Sub

    Friend ReadOnly Property ServerName As String
        Get
            Return server
        End Get
    End Property

    Friend ReadOnly Property Bound As LdifEntry
        Get
            If entry Is Nothing Then
                Dim directory As List(Of LdifEntry) = LdifEntry.Load(server)
                If dn = "" Then
                    entry = New LdifEntry("")
                Else
                    entry = LdifEntry.Find(directory, dn)
                    If entry Is Nothing Then Throw New COMException("There is no such object on the server: " & dn)
                End If
            End If
            Return entry
        End Get
    End Property
End Class
