' Stand-in for Active Directory: searches the entries of an LDIF directory (see LdifEntry) with an
' LDAP filter: (&...) of (attribute=value) items, * wildcards, the escapes \5c \2a \28 \29 \00 and
' the bitwise AND rule attribute:1.2.840.113556.1.4.803:=value.
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

' Only Subtree: the root and every entry below it.
Public Enum SearchScope
    ''' <summary>
    ''' The SearchScope enum in System.DirectoryServices also has Base (0) and OneLevel (1); this
    ''' stub keeps only Subtree, with the same value 2, and FindAll never reads the SearchScope
    ''' property.
    ''' </summary>
    Subtree = 2
End Enum

Public Class DirectorySearcher
    Private ReadOnly root As DirectoryEntry
    Public Property Filter As String = "(objectClass=*)"
    Public Property SearchScope As SearchScope = SearchScope.Subtree
    Public ReadOnly Property PropertiesToLoad As New StringCollection

    Public Sub New(ByVal searchRoot As DirectoryEntry)
        root = searchRoot
    End Sub

    Public Function FindAll() As SearchResultCollection
        Dim rootDn As String = root.Bound.Dn
        Dim results As New SearchResultCollection
        For Each entry As LdifEntry In LdifEntry.Load(root.ServerName)
            Dim inScope As Boolean = rootDn = "" OrElse entry.Dn.Equals(rootDn, StringComparison.OrdinalIgnoreCase) OrElse entry.Dn.EndsWith("," & rootDn, StringComparison.OrdinalIgnoreCase)
            If inScope AndAlso Matches(Filter, entry) Then
                results.Add(New SearchResult(root.ServerName, entry, PropertiesToLoad))
            End If
        Next
        Return results
    End Function

    ' A search holds nothing open between calls here.
    Public Sub Dispose()
    End Sub

    Private Shared Function Matches(ByVal filterText As String, ByVal entry As LdifEntry) As Boolean
        Dim inner As String = filterText.Trim
        inner = inner.Substring(1, inner.Length - 2)
        ' Only an (&...) of simple items is read here, whereas an LDAP filter may also use | and
        ' !; a filter starting with either is not parsed as a composition.
        If inner.StartsWith("&") Then
            For Each item As Match In Regex.Matches(inner.Substring(1), "\([^()]*\)")
                If Not Matches(item.Value, entry) Then Return False
            Next
            Return True
        End If
        Dim eq As Integer = inner.IndexOf("=")
        Dim attribute As String = inner.Substring(0, eq)
        Dim value As String = inner.Substring(eq + 1)
        Dim values As PropertyValueCollection = entry.Properties(attribute.Split(":"c)(0))
        If attribute.EndsWith(":1.2.840.113556.1.4.803:") Then
            Dim mask As Long = CLng(value)
            Return values.Exists(Function(v) (CLng(v) And mask) = mask)
        End If
        Dim pattern As String = "^" & String.Join(".*", Array.ConvertAll(value.Split("*"c), Function(part) Regex.Escape(Unescape(part)))) & "$"
        Return values.Exists(Function(v) Regex.IsMatch(CStr(v), pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline))
    End Function

    Private Shared Function Unescape(ByVal value As String) As String
        Return Regex.Replace(value, "\\([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString)
    End Function
End Class

Public Class SearchResultCollection
    Inherits List(Of SearchResult)

    Public Sub Dispose()
        Clear()
    End Sub
End Class

Public Class SearchResult
    Private ReadOnly server As String
    Private ReadOnly dn As String
    Public ReadOnly Properties As PropertyCollection

    ' Loads the attributes named in PropertiesToLoad, or all of them when it is empty.
    Friend Sub New(ByVal server As String, ByVal entry As LdifEntry, ByVal toLoad As StringCollection)
        Me.server = server
        dn = entry.Dn
        If toLoad.Count = 0 Then
            Properties = entry.Properties
        Else
            Properties = New PropertyCollection
            For Each name As String In toLoad
                Properties(name).AddRange(entry.Properties(name))
            Next
        End If
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return "LDAP://" & server & "/" & dn
        End Get
    End Property

    Public Function GetDirectoryEntry() As DirectoryEntry
        Return New DirectoryEntry(Path)
    End Function
End Class
