Imports ADSyncManager
Imports Microsoft.Win32

' The manager's jobs through frmManager as a user drives it.
Public Class ManagerTests
    Inherits RegistryTest

    ''' <summary>
    ''' The library data DmsStub serves: one login with its password and two libraries, ACTIVE and
    ''' ARCHIVE, neither with users or groups. The connection tests expect exactly these two library
    ''' names. Any other password fails because this is the only login.
    ''' </summary>
    Public Const Data As String = "{""customer_id"": 7, ""logins"": {""wsadmin"": ""Secret-Pass1""}, ""libraries"": {""ACTIVE"": {""users"": [], ""groups"": []}, ""ARCHIVE"": {""users"": [], ""groups"": []}}}"
    ''' <summary>
    ''' Tests read back the texts the form showed from desktop.Messages, in the order they were
    ''' shown. Dialogs are answered through desktop.OnDialog.
    ''' </summary>
    Private ReadOnly desktop As New Desktop

    ''' <summary>
    ''' Runs body against a newly shown form inside desktop.Run, then closes the form. Each call
    ''' builds a new form, so a later call sees only what an earlier one saved.
    ''' </summary>
    Private Sub Open(ByVal body As Action(Of frmManager))
        desktop.Run(Sub()
                        Dim form As New frmManager
                        form.Show()
                        ' DoEvents lets the work queued by Show finish before the body reads or
                        ' changes controls, so fields filled at opening are already in place.
                        Application.DoEvents()
                        body(form)
                        form.Close()
                    End Sub)
    End Sub

    ' Opens the manager and connects it to a DMS stand-in as Test connection does, then opens the Jobs tab; gives the server's URL.
    Private Function OpenConnected(ByVal password As String, ByVal body As Action(Of frmManager)) As String
        ' The Using block disposes the stub only after Open returns. The whole body therefore runs
        ' against a live server, and the caller still gets the URL for its message checks.
        Using dms As New DmsStub(Data)
            Open(Sub(form)
                     form.txtWorksiteServer.Text = dms.Url
                     form.txtUser.Text = "wsadmin"
                     form.txtPassword.Text = password
                     ' Connecting must come before the tab switch. Without a successful connection
                     ' the form keeps tabSettings selected and shows a refusal, as the
                     ' wrong-password test checks.
                     Press(form.BtnTest)
                     form.TabApp.SelectedTab = form.TabJobs
                     body(form)
                 End Sub)
            Return dms.Url
        End Using
    End Function

    ''' <summary>
    ''' Fills a complete, valid job named staff: only the first library is ticked and the new-user
    ''' password meets every save rule. The check boxes mix on and off so each Y and N in the
    ''' registry can be told apart.
    ''' </summary>
    Private Shared Sub FillJob(ByVal form As frmManager)
        ' New Job comes first so no value from an earlier job remains in the fields.
        Press(form.mnuNewJob)
        form.txtJobName.Text = "staff"
        form.chkEnabled.Checked = True
        form.txtDomain.Text = "dc1"
        form.txtPort.Text = "389"
        ' Item 0 is ACTIVE, the first library the connection listed.
        form.lvDatabases.Items(0).Checked = True
        form.txtUsers.Text = "LDAP://dc1/CN=DMS Users,DC=example,DC=local"
        form.txtGroups.Text = "LDAP://dc1/CN=DMS Groups,DC=example,DC=local"
        form.chkExternalUsers.Checked = True
        form.txtDefaultDatabase.Text = "ACTIVE"
        form.txtNewUserPassword.Text = "Welcome-2026"
        form.cboName.Text = "SAMAccountName"
        form.cboFullName.Text = "displayName"
        form.cboCustom1.Text = "department"
        form.chkPreventNOSOverwriting.Checked = True
        form.chkRemoveWrongMembers.Checked = False
        form.chkCheckForDisabledADUsers.Checked = False
        form.chkClearEmalforDisabledUsers.Checked = True
    End Sub

    ''' <summary>
    ''' Selects the row whose text is job and raises OnMouseDown at its centre, as a real click
    ''' would. Single throws if no row, or more than one row, has that text. The job-menu test uses
    ''' a right click before choosing a menu item.
    ''' </summary>
    Private Shared Sub Click(ByVal form As frmManager, ByVal job As String, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Dim item As ListViewItem = form.lvJobs.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = job)
        item.Selected = True
        ' The centre comes from the item's bounds with integer division. For example, X 0, width
        ' 100, Y 20 and height 17 give the point (50, 28).
        Dim centre As New Drawing.Point(item.Bounds.X + item.Bounds.Width \ 2, item.Bounds.Y + item.Bounds.Height \ 2)
        CallPrivate(form.lvJobs, "OnMouseDown", New MouseEventArgs(button, 1, centre.X, centre.Y, 0))
    End Sub

    <Fact>
    Public Sub OpenShowsLicenceVersionFieldListsAndJobs()
        ' An empty suffix writes to the root settings key. The job keys alpha (enabled) and beta
        ' (disabled) should show a tick and a cross.
        SetValues("", "Server", "http://127.0.0.1:9")
        SetValues("\alpha", "Enabled", "Y")
        SetValues("\beta", "Enabled", "N")
        Open(Sub(form)
                 Dim domain As String = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.DomainName
                 ' With no licence stored, the label shows the machine's domain name followed by
                 ' the no-licence text.
                 Assert.Equal(domain & " - No AD Sync license found", form.lblLicense.Text)
                 ' Only requires the version label to differ from its placeholder text; no
                 ' particular number is fixed.
                 Assert.NotEqual("Version", form.lblVersion.Text)
                 Assert.Equal("http://127.0.0.1:9", form.txtWorksiteServer.Text)
                 Assert.Contains("physicalDeliveryOfficeName", form.cboLocation.Items.Cast(Of String))
                 Assert.Contains("mail", form.cboCustom3.Items.Cast(Of String))
                 Assert.Equal(2, form.ImageList1.Images.Count)
                 ' Rows are sorted before comparing, so the order in which the form lists the jobs
                 ' does not matter.
                 Assert.Equal({"alpha:tick", "beta:cross"}, form.lvJobs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & ":" & i.ImageKey).OrderBy(Function(s) s))
             End Sub)
        ' Opening with valid settings must show no message at all.
        Assert.Empty(desktop.Messages)
    End Sub

    <Fact>
    Public Sub SaveSettingsWritesTheSixValuesAndReopeningShowsThem()
        Open(Sub(form)
                 form.txtWorksiteServer.Text = "http://127.0.0.1:9"
                 form.txtUser.Text = "wsadmin"
                 form.txtPassword.Text = "Secret-Pass1"
                 ' A numeric interval passes the check that IntervalMustBeNumeric exercises.
                 form.txtInterval.Text = "45"
                 ' 2500 is shown beside the box as 2.5 MB when the form is reopened, that is, 2500
                 ' divided by 1000.
                 form.numMax.Value = 2500
                 form.txtLogFile.Text = "/var/log/adsync"
                 Press(form.btnSaveSettings)
             End Sub)
        ' Exactly one message appears, so saving raised no validation error.
        Assert.Equal({"Settings saved"}, desktop.Messages)
        ' The password is stored protected rather than as typed; Unprotect turns the stored value
        ' back into the typed one.
        Assert.Equal("Secret-Pass1", Unprotect(Registry.GetValue(Key, "Password", "")))
        ' A second, new form reads only what the registry holds, so matching values prove they
        ' were saved rather than left in the controls.
        Open(Sub(form)
                 Assert.Equal({"http://127.0.0.1:9", "wsadmin", "Secret-Pass1", "45", "/var/log/adsync", "2.5 MB"},
                              {form.txtWorksiteServer.Text, form.txtUser.Text, form.txtPassword.Text, form.txtInterval.Text, form.txtLogFile.Text, form.lblMb.Text})
                 Assert.Equal(2500D, form.numMax.Value)
             End Sub)
    End Sub

    <Fact>
    Public Sub BrowsePicksTheLogFolder()
        ' The folder must exist so the browse dialog can return it as the selected path.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(Directory, "logs")).FullName
        ' The dialog is answered by pressing its own accept button, which keeps the preset path.
        desktop.OnDialog = Sub(dialog)
                               Press(dialog.AcceptButton)
                           End Sub
        Open(Sub(form)
                 ' Presetting SelectedPath before Browse opens the dialog decides what the
                 ' accepted dialog returns.
                 form.FolderBrowserDialog1.SelectedPath = folder
                 Press(form.btnLogFile)
                 Assert.Equal(folder, form.txtLogFile.Text)
             End Sub)
    End Sub

    <Fact>
    Public Sub IntervalMustBeNumeric()
        Open(Sub(form)
                 ' Setting the text triggers the form's check at once. A non-numeric entry is
                 ' cleared and a message explains why.
                 form.txtInterval.Text = "4x"
                 Assert.Equal("", form.txtInterval.Text)
             End Sub)
        Assert.Equal({"Please enter a numeric interval value in seconds"}, desktop.Messages)
    End Sub

    <Fact>
    Public Sub TestConnectionListsTheLibrariesAndOpensTheJobsTab()
        Dim url As String = OpenConnected("Secret-Pass1",
            Sub(form)
                ' The libraries appear in the order the data lists them.
                Assert.Equal({"ACTIVE", "ARCHIVE"}, form.lvDatabases.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                Assert.Same(form.TabJobs, form.TabApp.SelectedTab)
                ' After the connection test, the private field x_auth_token is expected to hold an
                ' empty string.
                Assert.Equal("", PrivateField(form, "x_auth_token"))
            End Sub)
        ' The message ends with the stub's URL, which OpenConnected returns.
        Assert.Equal({"Connected to worksite server " & url}, desktop.Messages)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedAndTheJobsTabStaysClosed()
        Dim url As String = OpenConnected("wrong",
            Sub(form)
                ' A refused login leaves the library list empty. The settings tab stays selected
                ' because the body's switch to TabJobs was refused.
                Assert.Equal(0, form.lvDatabases.Items.Count)
                Assert.Same(form.tabSettings, form.TabApp.SelectedTab)
            End Sub)
        ' Two messages appear: the failed connection, then the refusal caused by selecting
        ' TabJobs.
        Assert.Equal({"Failed to connect to worksite server " & url, "Please connect to iManage system before configuring jobs"}, desktop.Messages)
    End Sub

    <Fact>
    Public Sub SaveJobWritesTheJobAndItsMappingThenAClickLoadsItBack()
        Dim url As String = OpenConnected("Secret-Pass1",
            Sub(form)
                FillJob(form)
                Press(form.btnSaveJob)
                ' The saved job appears in the job list at once.
                Assert.Equal({"staff"}, form.lvJobs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                ' New Job clears the fields, so the values checked after the click can only have
                ' come from the registry.
                Press(form.mnuNewJob)
                Assert.Equal("", form.cboName.Text)
                ' A left click on the row loads the saved job back into every field.
                Click(form, "staff")
                Assert.Equal({"staff", "dc1", "389", "LDAP://dc1/CN=DMS Users,DC=example,DC=local", "LDAP://dc1/CN=DMS Groups,DC=example,DC=local", "ACTIVE", "Welcome-2026", "SAMAccountName", "displayName", "department"},
                             {form.txtJobName.Text, form.txtDomain.Text, form.txtPort.Text, form.txtUsers.Text, form.txtGroups.Text, form.txtDefaultDatabase.Text, form.txtNewUserPassword.Text, form.cboName.Text, form.cboFullName.Text, form.cboCustom1.Text})
                ' FillJob ticked only ACTIVE, so ARCHIVE comes back unchecked.
                Assert.Equal({True, False}, form.lvDatabases.Items.Cast(Of ListViewItem).Select(Function(i) i.Checked))
                Assert.Equal({True, True, True, False, False, True},
                             {form.chkEnabled.Checked, form.chkExternalUsers.Checked, form.chkPreventNOSOverwriting.Checked, form.chkRemoveWrongMembers.Checked, form.chkCheckForDisabledADUsers.Checked, form.chkClearEmalforDisabledUsers.Checked})
            End Sub)
        Assert.Equal({"Connected to worksite server " & url, "Job Saved"}, desktop.Messages)
        Dim job As String = Key & "\staff"
        ' NewUserPassword is stored protected, like the connection password.
        Assert.Equal("Welcome-2026", Unprotect(Registry.GetValue(job, "NewUserPassword", "")))
        ' Check boxes are stored as Y or N, and Database holds ACTIVE alone. DocFileServer holds
        ' DEFSERVER, the value New Job puts in txtDefaultFileServer, since FillJob never sets it.
        Assert.Equal({"Y", "dc1", "389", "ACTIVE", "Y", "Y", "N", "N", "Y", "DEFSERVER"},
                     {"Enabled", "ADServer", "Port", "Database", "ExternalUsers", "PreventNOSOverwriting", "RemoveWrongMembers", "CheckForDisabledADUsers", "ClearEmailAddressForDisabledUsers", "DocFileServer"}.Select(Function(name) CStr(Registry.GetValue(job, name, Nothing))))
        ' Mappings live in the job's ADMapping subkey. Email was left empty and is written as an
        ' empty string.
        Assert.Equal({"SAMAccountName", "displayName", "department", ""},
                     {"Name", "FullName", "Custom1", "Email"}.Select(Function(name) CStr(Registry.GetValue(job & "\ADMapping", name, Nothing))))
    End Sub

    <Fact>
    Public Sub SaveJobRefusesAWeakPasswordNoDatabaseMissingMappingOrName()
        Dim url As String = OpenConnected("Secret-Pass1",
            Sub(form)
                FillJob(form)
                ' Each weak password breaks one rule: 11 characters is too short, then no
                ' uppercase, then no lowercase, then twelve letters with no digit or special
                ' character. Each press gives the same message and saves nothing.
                For Each weak As String In {"Welcome-202", "welcome-2026", "WELCOME-2026", "Welcomeabcde"}
                    form.txtNewUserPassword.Text = weak
                    Press(form.btnSaveJob)
                Next
                ' "!" counts as a special character, so this password passes and the next check,
                ' for a ticked library, is reached.
                form.txtNewUserPassword.Text = "Welcome!abcd"
                form.lvDatabases.Items(0).Checked = False
                Press(form.btnSaveJob)
                ' Ticking ARCHIVE satisfies the library check. Clearing the full-name mapping then
                ' makes the mapping check fail.
                form.lvDatabases.Items(1).Checked = True
                form.cboFullName.Text = ""
                Press(form.btnSaveJob)
                ' A missing mapping also switches the job's tab page to TabADMapping.
                Assert.Same(form.TabADMapping, form.tabJob.SelectedTab)
                ' With every other check passing, only the empty job name is left to refuse.
                form.txtJobName.Text = ""
                Press(form.btnSaveJob)
            End Sub)
        Dim weakPassword As String = "Pasword does not mean minimum requirements, at least 12 characters, at least 1 uppercase letter, at least 1 lowercase letter, at least 1 number or special character"
        Assert.Equal({"Connected to worksite server " & url, weakPassword, weakPassword, weakPassword, weakPassword,
                      "Please select at least one iManage database for the import", "Please enter the Active directory mappings", "Please enter a job name"}, desktop.Messages)
        ' No attempt created the job's registry key, so every refusal happened before anything was
        ' written.
        Assert.Null(Registry.LocalMachine.OpenSubKey("Software\TorneFen\ADSyncService\staff"))
    End Sub

    <Fact>
    Public Sub JobMenuRenamesDeletesCopiesAndClears()
        ' alpha has a Base64 password and a full-name mapping but no Name mapping. The first
        ' rename is therefore refused, while the form still shows the password decoded.
        SetValues("\alpha", "Enabled", "Y", "ADServer", "dc1", "Port", "389", "NewUserPassword", Base64("Welcome-2026"))
        SetValues("\alpha\ADMapping", "FullName", "displayName")
        SetValues("\beta", "Enabled", "N")
        ' Every dialog in this test is the rename prompt. Its one TextBox gets gamma and the
        ' dialog reports OK.
        desktop.OnDialog = Sub(dialog)
                               dialog.Controls.OfType(Of TextBox).Single.Text = "gamma"
                               dialog.DialogResult = DialogResult.OK
                           End Sub
        Dim url As String = OpenConnected("Secret-Pass1",
            Sub(form)
                ' A right click loads the job, as the password field shows, before the context
                ' menu item is used.
                Click(form, "alpha", MouseButtons.Right)
                Assert.Equal("Welcome-2026", form.txtNewUserPassword.Text)
                Press(form.mnuRename)
                ' The mapping check refused the rename, so both names remain.
                Assert.Equal({"alpha", "beta"}, form.lvJobs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(s) s))
                ' Adding the Name mapping in the registry and clicking again lets the same rename
                ' succeed.
                SetValues("\alpha\ADMapping", "Name", "SAMAccountName")
                Click(form, "alpha", MouseButtons.Right)
                Press(form.mnuRename)
                Assert.Equal({"beta", "gamma"}, form.lvJobs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(s) s))
                Click(form, "beta", MouseButtons.Right)
                ' Deleting asks for confirmation, naming the job in the message.
                Press(form.mnuDelete)
                Assert.Equal({"gamma"}, form.lvJobs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                Click(form, "gamma")
                ' Copy keeps the loaded settings, such as the domain, but empties the job name so
                ' the copy must be named before saving.
                Press(form.mnuCopy)
                Assert.Equal({"", "dc1"}, {form.txtJobName.Text, form.txtDomain.Text})
                Press(form.mnuNewJob)
                ' New Job empties the fields and the mapping but fills the default file server
                ' with DEFSERVER.
                Assert.Equal({"", "", "DEFSERVER"}, {form.txtDomain.Text, form.cboName.Text, form.txtDefaultFileServer.Text})
            End Sub)
        ' One mapping refusal comes from the first rename and one delete confirmation follows; the
        ' successful rename and the copy show nothing.
        Assert.Equal({"Connected to worksite server " & url, "Please enter the Active directory mappings", "Delete job beta?"}, desktop.Messages)
        ' Only gamma is left under the service's key: beta was deleted, and alpha's key now exists
        ' under the new name.
        Assert.Equal({"gamma"}, Registry.LocalMachine.OpenSubKey("Software\TorneFen\ADSyncService").GetSubKeyNames)
        ' The rename carried both the job's values and its ADMapping subkey over to gamma.
        Assert.Equal({"dc1", "displayName"}, {Registry.GetValue(Key & "\gamma", "ADServer", ""), Registry.GetValue(Key & "\gamma\ADMapping", "FullName", "")})
    End Sub

    <Fact>
    Public Sub DefaultsFillTheUsualMapping()
        Open(Sub(form)
                 form.tabJob.SelectedTab = form.TabADMapping
                 ' Defaults fills the name, full-name, e-mail, location and phone mappings with
                 ' the usual Active Directory attributes.
                 Press(form.btnDefaults)
                 Assert.Equal({"SAMAccountName", "displayName", "mail", "physicalDeliveryOfficeName", "telephoneNumber"},
                              {form.cboName.Text, form.cboFullName.Text, form.cboEmail.Text, form.cboLocation.Text, form.cboPhone.Text})
             End Sub)
    End Sub

    <Fact>
    Public Sub EyeShowsTheNewUserPasswordWhileTheMouseIsOverIt()
        Open(Sub(form)
                 ' Hovering over PictureBox1 sets PasswordChar to the null character, so the
                 ' password shows as plain text.
                 CallPrivate(form.PictureBox1, "OnMouseHover", EventArgs.Empty)
                 Assert.Equal(ChrW(0), form.txtNewUserPassword.PasswordChar)
                 ' Leaving PictureBox1 restores the asterisk mask.
                 CallPrivate(form.PictureBox1, "OnMouseLeave", EventArgs.Empty)
                 Assert.Equal("*"c, form.txtNewUserPassword.PasswordChar)
             End Sub)
    End Sub
End Class
