Imports ADSyncManager

' The AD group lookup through frmLookup and the manager's Users... and Groups... buttons,
' on a small directory for the Active Directory stand-in.
Public Class LookupTests
    Inherits RegistryTest

    ''' <summary>
    ''' Two groups and one user. The group names hold parentheses and a backslash, which an LDAP
    ''' filter value must carry escaped. The user STAFF contains "aff" but is no group, and the
    ''' tests expect it to be left out.
    ''' </summary>
    Private Const Ldif As String =
        "dn: CN=Staff (London),OU=Groups,DC=example,DC=local" & vbLf & "objectClass: top" & vbLf & "objectClass: group" & vbLf & "sAMAccountName: STAFFLON" & vbLf & "name: Staff (London)" & vbLf & vbLf &
        "dn: CN=IT\Ops,OU=Groups,DC=example,DC=local" & vbLf & "objectClass: group" & vbLf & "sAMAccountName: ITOPS" & vbLf & "name: IT\Ops" & vbLf & vbLf &
        "dn: CN=Staff,OU=Users,DC=example,DC=local" & vbLf & "objectClass: user" & vbLf & "sAMAccountName: STAFF" & vbLf & "name: Staff" & vbLf
    ''' <summary>
    ''' xUnit builds a new instance for each test, so Messages holds only that test's message boxes,
    ''' and each test gets its own temporary directory.
    ''' </summary>
    Private ReadOnly desktop As New Desktop

    Public Sub New()
        WriteDirectory("dc1", Ldif)
    End Sub

    ''' <summary>
    ''' Each row is "ID path", taken from the first two columns of the results list. If the form
    ''' code throws, Run rethrows the exception, so the test fails rather than getting Nothing.
    ''' </summary>
    Private Function Search(ByVal server As String, ByVal query As String) As String()
        Dim rows As String() = Nothing
        desktop.Run(Sub()
                        Dim lookup As New frmLookup With {.ADServer = server, .Port = "389"}
                        lookup.Show()
                        lookup.txtQuery.Text = query
                        Press(lookup.btnSearch)
                        rows = lookup.lvResults.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(1).Text).ToArray
                    End Sub)
        Return rows
    End Function

    <Fact>
    Public Sub SearchFindsGroupsByPartOfTheirNameWithTheirPaths()
        Assert.Equal({"STAFFLON LDAP://dc1/CN=Staff (London),OU=Groups,DC=example,DC=local"}, Search("dc1", "aff"))
        ' An empty query returns every group in file order, here STAFFLON then ITOPS, and never
        ' the user.
        Assert.Equal({"STAFFLON", "ITOPS"}, Search("dc1", "").Select(Function(row) row.Split(" "c)(0)))
        Assert.Equal({"STAFFLON LDAP://dc1/CN=Staff (London),OU=Groups,DC=example,DC=local"}, Search("dc1", "f (L"))
        Assert.Equal({"ITOPS LDAP://dc1/CN=IT\Ops,OU=Groups,DC=example,DC=local"}, Search("dc1", "T\O"))
        Assert.Empty(desktop.Messages)
    End Sub

    <Fact>
    Public Sub UnreachableServerIsReported()
        Assert.Empty(Search("dc9", "staff"))
        Assert.Equal({"Unable to access Active Directory, please check the Active directory server name"}, desktop.Messages)
    End Sub

    <Fact>
    Public Sub UsersAndGroupsButtonsFillTheChosenGroupsPath()
        ' This answers the lookup dialog that the manager opens. It checks that the domain and
        ' port typed in the manager reach the dialog, searches for "ops", selects the first row
        ' and confirms with OK.
        desktop.OnDialog = Sub(dialog)
                               Dim lookup As frmLookup = dialog
                               Assert.Equal({"dc1", "389"}, {lookup.ADServer, lookup.Port})
                               lookup.txtQuery.Text = "ops"
                               Press(lookup.btnSearch)
                               lookup.lvResults.Items(0).Selected = True
                               Press(lookup.btnOK)
                           End Sub
        desktop.Run(Sub()
                        Dim form As New frmManager
                        form.Show()
                        ' This press comes before the domain and port are filled in, so it must
                        ' give the one message checked at the end and open no dialog; otherwise
                        ' OnDialog's assertion on "dc1" would fail.
                        Press(form.btnLookupUsers)
                        form.txtDomain.Text = "dc1"
                        form.txtPort.Text = "389"
                        Press(form.btnLookupUsers)
                        Press(form.btnLookupGroups)
                        ' Both buttons are answered by the same handler, so both boxes must
                        ' receive the ITOPS path.
                        Assert.Equal({"LDAP://dc1/CN=IT\Ops,OU=Groups,DC=example,DC=local", "LDAP://dc1/CN=IT\Ops,OU=Groups,DC=example,DC=local"}, {form.txtUsers.Text, form.txtGroups.Text})
                        Assert.True(form.Enabled)
                    End Sub)
        Assert.Equal({"Please enter an Active Directory Domain Server name and port number"}, desktop.Messages)
    End Sub
End Class
