Imports System.DirectoryServices

Public Class frmLookup
    '. Note the search will use this server
    Public ADServer As String
    Public Port As String
    '. Note this will be the selected result
    Public Result As String


    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        '. This will perform a Search of Active directory for a Group Object
        '. Results Will be displayed as account name and container path

        Dim _Path As String
        _Path = "LDAP://" & ADServer

        Try
            Dim TempEntry As New DirectoryEntry(_Path)
            ' Forces a bind here, so an unreachable server fails inside the Try and shows the
            ' message below.
            TempEntry.RefreshCache()

            Dim TempSearch As New DirectorySearcher(TempEntry)
            If txtQuery.Text <> "" Then
                '. We have a search criteria
                Dim _Query As String = txtQuery.Text.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
                ' Backslash is escaped before the other characters so the escapes added for
                ' brackets and null are not escaped again; for example a(b becomes the filter
                ' value *a\28b*.
                TempSearch.Filter = "(&(objectClass=group)(name=*" & _Query & "*))"
            Else
                TempSearch.Filter = "(&(objectClass=group)(name=*))"
            End If

            TempSearch.SearchScope = SearchScope.Subtree

            Dim Results As SearchResultCollection
            Dim TempResult As SearchResult
            Dim TempGroupEntry As DirectoryEntry
            Dim TempItem As ListViewItem
            '. Do the search
            Results = TempSearch.FindAll()
            '. Loop through the results
            lvResults.Items.Clear()
            For Each TempResult In Results
                '. Create a new entry from the result
                TempGroupEntry = TempResult.GetDirectoryEntry()
                '. Add to the list control
                TempItem = lvResults.Items.Add(TempGroupEntry.Properties("samaccountname").Value)
                TempItem.SubItems.Add(TempResult.Path)
                TempGroupEntry.Dispose()
            Next
            Results.Dispose()
            TempSearch.Dispose()
            TempEntry.Dispose()

        Catch ex As Exception
            MessageBox.Show("Unable to access Active Directory, please check the Active directory server name")
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        '. Set the result to the path of the selected group
        Result = ""
        If lvResults.SelectedItems.Count > 0 Then
            Dim _SelectedItem As ListViewItem
            _SelectedItem = lvResults.SelectedItems(0)

            ' SubItems(1) holds the path added in the search loop; Result stays empty when nothing
            ' is selected.
            Result = _SelectedItem.SubItems(1).Text
        End If

        ' Ending the dialog with a result hides it and keeps the form alive, so the caller can still
        ' read Result; under Mono a dialog hidden with Hide() leaves the manager's window disabled.
        Me.DialogResult = DialogResult.OK
    End Sub


    Private Sub lbxResults_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    End Sub


    Private Sub frmLookup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '. this will make sure the list view has the correct columns for showing group names
        lvResults.Columns.Add("Name", CInt(lvResults.Width * 0.3))
        lvResults.Columns.Add("Container", CInt(lvResults.Width * 0.7))
        lvResults.View = View.Details

    End Sub

End Class
