' Stand-in for Active Directory: one entry of a directory read from an LDIF file
' (dn: then attribute: value lines, entries apart by a blank line, continued lines starting
' with a space). distinguishedName is the entry's DN.
Imports System.IO
Imports System.Runtime.InteropServices

Friend Class LdifEntry
    Public ReadOnly Dn As String
    Public ReadOnly Properties As New PropertyCollection

    Public Sub New(ByVal dn As String)
        Me.Dn = dn
        If dn <> "" Then Properties("distinguishedName").Add(dn)
    End Sub

    Public Shared Function Load(ByVal server As String) As List(Of LdifEntry)
        Dim file As String = Path.Combine(If(Environment.GetEnvironmentVariable("AD_STUB_DIRECTORY"), ""), server.Split(":"c)(0) & ".ldif")
        If server = "" OrElse Not IO.File.Exists(file) Then
            Throw New COMException("The server is not operational: " & server)
        End If
        Dim entries As New List(Of LdifEntry)
        Dim lines As New List(Of String)
        For Each line As String In IO.File.ReadAllLines(file)
            If line.StartsWith(" ") AndAlso lines.Count > 0 Then
                lines(lines.Count - 1) &= line.Substring(1)
            ElseIf Not line.StartsWith("#") Then
                lines.Add(line)
            End If
        Next
        Dim current As LdifEntry = Nothing
        For Each line As String In lines
            Dim colon As Integer = line.IndexOf(":")
            If line.Trim = "" Then
                current = Nothing
            ElseIf colon > 0 Then
                Dim name As String = line.Substring(0, colon).Trim
                Dim value As String = line.Substring(colon + 1).Trim
                If current Is Nothing Then
                    current = New LdifEntry(value)
                    entries.Add(current)
                ElseIf Not name.Equals("distinguishedName", StringComparison.OrdinalIgnoreCase) Then
                    current.Properties(name).Add(value)
                End If
            End If
        Next
        Return entries
    End Function

    Public Shared Function Find(ByVal entries As List(Of LdifEntry), ByVal dn As String) As LdifEntry
        Return entries.Find(Function(e) e.Dn.Equals(dn, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

' Attribute values by name, in any case; an absent attribute gives an empty collection.
Public Class PropertyCollection
    Private ReadOnly values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
        Get
            If Not values.ContainsKey(propertyName) Then values(propertyName) = New PropertyValueCollection
            Return values(propertyName)
        End Get
    End Property
End Class

Public Class PropertyValueCollection
    Inherits List(Of Object)

    ' Nothing when empty, the value when there is one, else all of them.
    Public ReadOnly Property Value As Object
        Get
            Select Case Count
                Case 0 : Return Nothing
                Case 1 : Return Me(0)
                Case Else : Return ToArray()
            End Select
        End Get
    End Property
End Class
