Imports Microsoft.Win32
Imports System.Text
Imports System.Text.RegularExpressions
Public Class frmManager
    ''' <summary>
    ''' Registry subkey path under HKEY_LOCAL_MACHINE that holds the global settings as values and
    ''' one subkey per job; OpenSubKey, CreateSubKey, GetSubKeyNames and DeleteSubKeyTree all work
    ''' relative to it.
    ''' </summary>
    Public Const REGLOC As String = "HKEY_LOCAL_MACHINE"
    Public Const APPREG As String = "Software\TorneFen\ADSyncService"
    ''' <summary>
    ''' Token from LoginOAuth, sent by RestCall as the X-Auth-Token header; BtnTest_Click sets it
    ''' and IMLogout clears it.
    ''' </summary>
    Dim x_auth_token As String
    ''' <summary>
    ''' Base URL for relative RestCall endpoints, built in BtnTest_Click from the customer_id the
    ''' server returns; it stays empty until a connection test succeeds.
    ''' </summary>
    Dim customerendpoint As String
    ''' <summary>
    ''' Sent unescaped in the token request body, so it must contain only characters that are
    ''' already safe in a form-encoded value.
    ''' </summary>
    Dim client_id As String = "YOUR_CLIENT_ID"
    Dim client_secret As String = "YOUR_CLIENT_SECRET"
    ''' <summary>
    ''' Key for decrypting the downloaded license text; the cached local copy uses clientdomain as
    ''' its key instead.
    ''' </summary>
    Dim onlineencryptionpassword As String = "YOUR_LICENSE_ENCRYPTION_PASSWORD"
    Dim onlinelicensefile As String = "http://www.cytevio.example/public/encodedlicense.xml"
    Dim onlinexsdfile As String = "http://www.cytevio.example/public/encodedlicense.xsd"
    Dim bolLicensedADSync As Boolean = False
    Dim ADSynclicensestatus As String
    ''' <summary>
    ''' Domain used both to choose the matching Domain row in the license XML and as the key for the
    ''' local license cache, so it must be set before CheckEncodedLicense runs.
    ''' </summary>
    Dim clientdomain As String
    ''' <summary>
    ''' Set only when a connection test has fetched the customer details;
    ''' TabApp_SelectedIndexChanged uses it to keep the Jobs tab closed until then.
    ''' </summary>
    Dim bolConnected As Boolean = False
    Dim boliManCloud As Boolean = False
    Private Sub txtInterval_TextChanged(sender As Object, e As EventArgs) Handles txtInterval.TextChanged
        ' Clear() below fires TextChanged again with an empty string, and this check stops that
        ' second pass from showing the message again.
        If txtInterval.Text <> "" Then
            ' IsNumeric also accepts values such as "1.5" or "-3", so those are kept as typed and
            ' saved to the registry unchanged.
            If Not IsNumeric(txtInterval.Text) Then
                txtInterval.Clear()
                MessageBox.Show("Please enter a numeric interval value in seconds", "AD Sync Manager")
                txtInterval.Focus()
            End If
        End If
    End Sub
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Requests a password-grant token with admin scope from the server typed in txtWorksiteServer,
    ''' posting user, password and client credentials as a form body, and returns the access_token
    ''' field; any failure (network, HTTP error status, bad JSON, missing field) returns "" and
    ''' BtnTest_Click treats that as not connected.
    ''' </summary>
    Private Function LoginOAuth() As String
        Dim weburl As String
        Dim json As String
        Dim ser As Object
        Dim parameters As String
        Dim byteArray As Byte()
        Dim request As Net.HttpWebRequest
        Dim response As Net.HttpWebResponse
        Dim outtext As String = ""
        Try
            weburl = txtWorksiteServer.Text & "/auth/oauth2/token"
            request = Net.WebRequest.Create(weburl)
            ' User name and password are escaped because they come from the user and may hold "&"
            ' or "=", which would otherwise split the form body.
            parameters = "username=" & Uri.EscapeDataString(txtUser.Text)
            parameters = parameters & "&password=" & Uri.EscapeDataString(txtPassword.Text)
            parameters = parameters & "&grant_type=password"
            parameters = parameters & "&client_id=" & client_id
            parameters = parameters & "&client_secret=" & client_secret
            parameters = parameters & "&scope=admin"
            ' ContentLength must equal the exact byte count written to the request stream; ASCII
            ' is enough here because every value has either been escaped or is fixed text.
            byteArray = Encoding.ASCII.GetBytes(parameters)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteArray.Length
            Using dataStream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using
            response = request.GetResponse()
            json = New System.IO.StreamReader(response.GetResponseStream()).ReadToEnd()
            response.Close()
            ' JavaScriptSerializer returns a dictionary for a JSON object, so the late-bound
            ' lookup by key works; a reply without access_token throws and lands in the Catch.
            ser = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(json)
            outtext = ser("access_token")
        Catch ex As Exception

        End Try
        Return outtext
    End Function
    ''' <summary>
    ''' Startup order matters: clientdomain is fixed first, then the license is checked against it,
    ''' then SetControls fills the mapping lists before saved values are put into them, and LoadJobs
    ''' runs last.
    ''' </summary>
    Private Sub frmManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim settings As RegistryKey
        Dim expirydate As Date
        Dim location As String = ""
        Dim testdomain As String = ""
        ' Registry.GetValue returns Nothing when the key itself is missing, and in VB Nothing
        ' compares equal to "", so on a first run testdomain acts as empty and the real domain is
        ' used.
        settings = Registry.LocalMachine.OpenSubKey(APPREG, False)
        testdomain = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "testdomain", "")
        If settings Is Nothing Then
            ' Creating the key here means the later GetValue calls find the key and return their
            ' default values instead of Nothing.
            settings = Registry.LocalMachine.CreateSubKey(APPREG)
        End If
        If testdomain = "" Then
            ' Domain name of this machine's network configuration; it is empty when the machine
            ' has no domain, and then no license Domain row can match it.
            clientdomain = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.DomainName
        Else
            clientdomain = testdomain
        End If

        ' The location and expiry date come back through ByRef and are used only in the label
        ' text; the returned string decides the case.
        ADSynclicensestatus = CheckEncodedLicense("ADSync", expirydate, location, False)
        Select Case ADSynclicensestatus
            Case "licensed"
                bolLicensedADSync = True
                lblLicense.Text = clientdomain & " - AD Sync license " & location & " - expires " & expirydate.ToLongDateString
            Case "expired"
                bolLicensedADSync = False
                lblLicense.Text = clientdomain & " - AD Sync License expired on " & expirydate.ToLongDateString
            Case Else
                bolLicensedADSync = False
                lblLicense.Text = clientdomain & " - No AD Sync license found"
        End Select
        ' A test domain override always leaves the product unlicensed, even when the license check
        ' above matched.
        If testdomain <> "" Then
            bolLicensedADSync = False
        End If
        SetControls()
        ' One Try covers every assignment, so if one fails (for example a stored MaxLogSizeKb
        ' outside numMax's range, or a password value that is not valid Base64) the fields after
        ' it keep their designer values.
        Try
            txtWorksiteServer.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "Server", "")
            txtUser.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "LoginUser", "")
            Dim strPassword As String = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "Password", "")
            txtPassword.Text = base64Decode(strPassword)
            ' The default 10000 KB is shown by numMax_ValueChanged as "10 MB".
            numMax.Value = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "MaxLogSizeKb", 10000)
            txtInterval.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "IntervalInSeconds", "")
            txtLogFile.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "LogDirectory", Application.StartupPath)
        Catch ex As Exception

        End Try

        LoadJobs()

    End Sub

    ''' <summary>
    ''' Returns "licensed", "expired" or "nolicense". It tries the online license first, and
    ''' location "online" lets CheckLicenseXML refresh the local cache on success. It falls back to
    ''' the cached file only when the online check ends as "nolicense" (download error or no
    ''' matching domain and product) and forceonline is False. An online "expired" result is final.
    ''' </summary>
    Private Function CheckEncodedLicense(ByRef licenseproduct As String, ByRef expirydate As Date, ByRef location As String, forceonline As Boolean) As String
        Dim licensedatacurrent As New DataSet
        ' Local cache path under the user's AppData; DownloadLocalLicenseFile writes to the same
        ' path.
        Dim localfilelocation As String = Environ("Appdata") & "\ADSyncService\encodedlicense.xml"
        Dim schemafilelocation As String = Application.StartupPath & "\encodedlicense.xsd"
        Dim strReader As IO.StreamReader
        Dim decodedtext As String
        Dim entext As String = ""
        Dim bolLicensed As Boolean = False
        Dim licensestatus As String = "nolicense"
        Dim stream_read As IO.Stream
        Dim stream_readXsd As IO.Stream

        Dim request, requestXsd As Net.HttpWebRequest
        Dim response, responseXsd As Net.HttpWebResponse

        Try
            location = "online"
            'if we can download the files then check for license
            request = Net.HttpWebRequest.Create(onlinelicensefile)
            requestXsd = Net.HttpWebRequest.Create(onlinexsdfile)
            response = request.GetResponse
            responseXsd = requestXsd.GetResponse
            If response.StatusCode = 200 Then
                stream_read = response.GetResponseStream()
                stream_readXsd = responseXsd.GetResponseStream()
                strReader = New IO.StreamReader(stream_read)
                entext = strReader.ReadToEnd
                Dim objencrypt As New Encrypt(onlineencryptionpassword)
                decodedtext = objencrypt.DecryptData(entext)
                Debug.Print(decodedtext)
                licensedatacurrent.ReadXmlSchema(stream_readXsd)
            Else
                location = "missing"
                decodedtext = ""
                Throw New Exception("Could Not retrieve document from the URL, response code:  " & response.StatusCode)
            End If
            bolLicensed = CheckLicenseXML(licenseproduct, decodedtext, expirydate, location, licensestatus)

        Catch ex As Exception
            location = "missing"
            decodedtext = ""
            bolLicensed = False
        End Try
        'if online file not found then check for local file
        If licensestatus = "nolicense" Then
            ' The local path needs the cached license and the schema file shipped beside the
            ' executable to both exist; the And is not short-circuiting, so both File.Exists calls
            ' always run.
            If (IO.File.Exists(localfilelocation) And IO.File.Exists(schemafilelocation)) And forceonline = False Then
                Try

                    location = "local"

                    'read xml 
                    strReader = My.Computer.FileSystem.OpenTextFileReader(localfilelocation)
                    entext = strReader.ReadToEnd
                    'decripttext
                    strReader.Close()
                    ' The local copy is decrypted with a key built from clientdomain, which
                    ' matches how DownloadLocalLicenseFile encrypts it, so a cache written under
                    ' another domain does not decrypt to the same license.
                    Dim objencrypt As New Encrypt(clientdomain)
                    decodedtext = objencrypt.DecryptData(entext)
                    Debug.Print(decodedtext)
                    licensedatacurrent.ReadXmlSchema(schemafilelocation)
                    bolLicensed = CheckLicenseXML(licenseproduct, decodedtext, expirydate, location, licensestatus)
                Catch ex As Exception
                    location = "missing"
                    decodedtext = ""
                    bolLicensed = False
                End Try
            End If
        End If
        Return licensestatus
    End Function

    ''' <summary>
    ''' Parses the decrypted XML into a DataSet and looks for the first Domain row matching
    ''' clientdomain, then the first child Product row matching licenseproduct, both compared
    ''' case-insensitively. It sets expirydate and status and returns True only for an unexpired
    ''' match. A matching domain without the product leaves status "nolicense".
    ''' </summary>
    Private Function CheckLicenseXML(licenseproduct As String, decodedtext As String, ByRef expirydate As Date, ByRef location As String, ByRef status As String) As Boolean
        Dim licensedata As New DataSet
        Dim licensedate As DataTable
        Dim strExpirydate, strMonth, strDay, strYear As String
        Dim bolLicensed As Boolean
        Dim strReader As IO.StringReader
        Dim xmlReader As Xml.XmlReader
        Try
            bolLicensed = False
            status = "nolicense"
            ' Empty text, which both callers pass after a failed download or decrypt, skips
            ' parsing and leaves the result unlicensed.
            If decodedtext <> "" Then
                strReader = New IO.StringReader(decodedtext)
                xmlReader = Xml.XmlReader.Create(strReader)
                licensedata.ReadXml(xmlReader)

                ' ReadXml infers tables from the XML; nested Product elements under Domain give
                ' the relation named "Domain_Product" that GetChildRows uses below.
                licensedate = licensedata.Tables("Domain")
                For Each drDomain As DataRow In licensedate.Rows
                    Debug.Print(drDomain("DomainName"))
                    ' DomainName is read late-bound; a missing or DBNull value throws, which the
                    ' Catch turns into location "missing" while status keeps its last value.
                    If clientdomain.ToUpper = drDomain("DomainName").toupper Then
                        Dim drProducts As DataRow() = drDomain.GetChildRows("Domain_Product")
                        For Each drProduct As DataRow In drProducts
                            If drProduct("ProductName").toupper = licenseproduct.ToUpper Then
                                strExpirydate = drProduct("expirydate")
                                ' Expiry is stored as day/month/year: "31/12/2030" splits into day
                                ' 31, month 12 and year 2030, giving New Date(2030, 12, 31).
                                strDay = strExpirydate.Split("/")(0)
                                strMonth = strExpirydate.Split("/")(1)
                                strYear = strExpirydate.Split("/")(2)
                                expirydate = New Date(strYear, strMonth, strDay)
                                ' The parsed date is midnight, so the license counts as expired
                                ' from the start of its expiry day; at 09:00 on 31/12/2030 the
                                ' check fails.
                                If expirydate > Now Then
                                    If location = "online" Then
                                        ' Only a license confirmed online refreshes the local
                                        ' cache; a license read from the cache does not rewrite
                                        ' it.
                                        DownloadLocalLicenseFile(licensedata)
                                    End If
                                    bolLicensed = True
                                    status = "licensed"
                                Else
                                    status = "expired"
                                End If
                                Exit For
                            End If
                        Next
                        ' Only the first row whose DomainName matches is examined, whether or not
                        ' it held the product.
                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception
            location = "missing"
        End Try
        Return bolLicensed
    End Function

    ''' <summary>
    ''' Writes the local cache: a copy of the parsed license trimmed to this domain's rows,
    ''' serialized without schema, encrypted with the clientdomain key and written over the AppData
    ''' file. Any failure is swallowed, including a missing ADSyncService folder, and the cache is
    ''' then left as it was.
    ''' </summary>
    Private Sub DownloadLocalLicenseFile(ds As DataSet)
        Dim licenseData As New DataSet
        Dim licensedate As New DataTable
        Dim licenseproducts As New DataTable
        Try
            ' Copy keeps the caller's DataSet whole, since rows are removed below.
            licenseData = ds.Copy
            licensedate = licenseData.Tables("Domain")
            ' Walking from the last index down lets a row be removed without shifting the indexes
            ' still to be visited.
            For i = licensedate.Rows.Count - 1 To 0 Step -1
                If clientdomain.ToUpper <> licensedate.Rows(i)("DomainName").toupper Then
                    licensedate.Rows.Remove(licensedate.Rows(i))
                End If
            Next
            Dim objStringWriter As New IO.StringWriter
            licenseData.WriteXml(objStringWriter, XmlWriteMode.IgnoreSchema)
            Dim strLoaddata As String = objStringWriter.ToString
            Dim objencrypt As New Encrypt(clientdomain)
            Dim entext As String = objencrypt.EncryptData(strLoaddata)
            Dim strWriter As New IO.StreamWriter(Environ("Appdata") & "\ADSyncService\encodedlicense.xml")
            strWriter.Write(entext)
            strWriter.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One-time setup called from frmManager_Load; calling it again would add a second column and
    ''' duplicate the fixed combo items, because only the SetADFieldNames lists are cleared first.
    ''' </summary>
    Private Sub SetControls()
        Me.lblVersion.Text = Application.ProductVersion
        'setup listview
        lvJobs.Columns.Add("Name", lvJobs.Width)
        lvJobs.View = View.List
        lvJobs.SmallImageList = ImageList1
        lvDatabases.Columns.Add("Database", lvDatabases.Width)
        lvDatabases.View = View.List
        ' Comma-separated attribute names from application settings feed every mapping combo that
        ' has no fixed list below.
        Dim strADFields As String = My.Settings.IADsUserFields
        'set up Name Mapping
        cboName.Items.Add("name")
        cboName.Items.Add("SAMAccountName")
        cboName.Items.Add("uid")

        cboFullName.Items.Add("cn")
        cboFullName.Items.Add("displayName")
        cboFullName.Items.Add("givenName")
        cboFullName.Items.Add("name")
        cboFullName.Items.Add("sn")
        cboFullName.Items.Add("userPrincipalName")

        cboPhone.Items.Add("telephoneNumber")
        cboPhone.Items.Add("homePhone")
        cboPhone.Items.Add("otherPhone")
        cboPhone.Items.Add("mobile")

        SetADFieldNames(cboLocation, strADFields)
        SetADFieldNames(cboExtension, strADFields)
        SetADFieldNames(cboFax, strADFields)
        SetADFieldNames(cboEmail, strADFields)
        SetADFieldNames(cboCustom1, strADFields)
        SetADFieldNames(cboCustom2, strADFields)
        SetADFieldNames(cboCustom3, strADFields)

    End Sub

    ''' <summary>
    ''' Replaces the combo's items with each comma-separated name as written, without trimming, and
    ''' sorts them: "mail,l,title" gives l, mail, title. An empty string gives one empty item.
    ''' </summary>
    Private Sub SetADFieldNames(cbo As ComboBox, strADFields As String)
        cbo.Items.Clear()
        Dim a As String() = strADFields.Split(",")
        Dim n As Integer
        For n = LBound(a) To UBound(a)
            cbo.Items.Add(a(n))
        Next n
        cbo.Sorted = True
    End Sub
    ''' <summary>
    ''' Rebuilds the job list from the subkeys of the application key, one item per subkey, with a
    ''' tick image when that job's Enabled value is "Y" and a cross otherwise; a missing Enabled
    ''' value counts as "N" here. Any error leaves the list partly or wholly empty and is swallowed.
    ''' </summary>
    Private Sub LoadJobs()
        Dim regkey As RegistryKey
        Dim arrJobs As String()
        Dim i As Integer
        Dim strJobID As String = ""
        Dim li As ListViewItem
        Dim strEnabled As String
        Try
            lvJobs.Clear()
            regkey = Registry.LocalMachine.OpenSubKey(APPREG, False)
            arrJobs = regkey.GetSubKeyNames
            For i = 0 To UBound(arrJobs)
                strJobID = arrJobs(i).ToString
                li = lvJobs.Items.Add(strJobID)
                strEnabled = Registry.GetValue("HKEY_LOCAL_MACHINE\" & "Software\TorneFen\ADSyncService\" & strJobID, "Enabled", "N").ToString.ToUpper
                If strEnabled = "Y" Then
                    li.ImageKey = "tick"
                Else
                    li.ImageKey = "cross"
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnSaveSettings_Click_1(sender As Object, e As EventArgs) Handles btnSaveSettings.Click
        SaveSettings()
        MessageBox.Show("Settings saved", "AD Sync Manager")
    End Sub

    ''' <summary>
    ''' Writes the global settings to the application key; Registry.SetValue creates the key if
    ''' needed. The password goes through base64Encode, so it is protected for this machine before
    ''' it is stored.
    ''' </summary>
    Private Sub SaveSettings()
        Dim strPassword As String = base64Encode(txtPassword.Text)
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "Server", txtWorksiteServer.Text)
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "LoginUser", txtUser.Text)
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "Password", strPassword)
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "IntervalInSeconds", txtInterval.Text)
        ' numMax.Value is a Decimal, which SetValue stores as a string value; frmManager_Load
        ' converts it back when assigning it to numMax.
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "MaxLogSizeKb", numMax.Value)
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService", "LogDirectory", txtLogFile.Text)
    End Sub

    ''' <summary>
    ''' The job under the pointer is loaded on any button, so a right-click both loads the job and
    ''' opens the menu whose Rename and Delete act on the selected item.
    ''' </summary>
    Private Sub lvJobs_MouseDown(sender As Object, e As MouseEventArgs) Handles lvJobs.MouseDown
        Dim li As ListViewItem = lvJobs.GetItemAt(e.X, e.Y)
        If li IsNot Nothing Then
            LoadJob(li.Text)
        End If
        If e.Button = Windows.Forms.MouseButtons.Right Then
            mnuJobs.Show(Cursor.Position)
        End If
    End Sub

    ''' <summary>
    ''' Fills the job tab from the job's subkey and its ADMapping subkey. Missing flag values use
    ''' the same defaults that ClearJobFields sets for a new job: Enabled Y, PreventNOSOverwriting
    ''' N, RemoveWrongMembers Y, file server DEFSERVER.
    ''' </summary>
    Private Sub LoadJob(strJobID As String)
        Dim strEnabled As String
        Dim strDatabases() As String 'array of registyry databases
        Dim Database As String 'comma delimited list of databases from registry
        Dim liDB As ListViewItem
        Dim strEnteredPassword As String
        txtJobName.Text = strJobID
        strEnabled = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "Enabled", "Y").ToString.ToUpper
        If strEnabled = "Y" Then
            chkEnabled.Checked = True
        Else
            chkEnabled.Checked = False
        End If
        If Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "PreventNOSOverwriting", "N").ToString.ToUpper = "Y" Then
            chkPreventNOSOverwriting.Checked = True
        Else
            chkPreventNOSOverwriting.Checked = False
        End If
        If Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "RemoveWrongMembers", "Y").ToString.ToUpper = "Y" Then
            chkRemoveWrongMembers.Checked = True
        Else
            chkRemoveWrongMembers.Checked = False
        End If
        If Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "CheckForDisabledADUsers", "Y").ToString.ToUpper = "Y" Then
            chkCheckForDisabledADUsers.Checked = True
        Else
            chkCheckForDisabledADUsers.Checked = False
        End If
        If Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "ClearEmailAddressForDisabledUsers", "N").ToString.ToUpper = "Y" Then
            chkClearEmalforDisabledUsers.Checked = True
        Else
            chkClearEmalforDisabledUsers.Checked = False
        End If
        txtDomain.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "ADServer", "")
        txtPort.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "Port", "")
        'set all databases to unchecked
        For Each liDB In lvDatabases.Items
            liDB.Checked = False
        Next
        'load in the comma list of databases from the registry
        Database = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "Database", "")
        ' The stored list is a comma-joined string such as "DB1,DB3", as written by SaveJob; names
        ' with no matching item in lvDatabases are dropped without notice.
        strDatabases = Database.Split(",")
        For Each db As String In strDatabases
            'assign registry databases to listview
            For Each liDB In lvDatabases.Items
                ' Matching ignores case, so a stored "db1" checks the item "DB1".
                If liDB.Text.ToUpper = db.ToUpper Then
                    liDB.Checked = True
                End If
            Next
        Next
        txtUsers.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "Users", "")
        If Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "ExternalUsers", "N").ToString.ToUpper = "Y" Then
            chkExternalUsers.Checked = True
        Else
            chkExternalUsers.Checked = False
        End If
        txtDefaultDatabase.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "DefaultDatabase", "")
        txtDefaultFileServer.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "DocFileServer", "DEFSERVER")
        strEnteredPassword = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "NewUserPassword", "")
        ' base64Decode undoes the machine protection applied by SaveJob; a value that cannot be
        ' unprotected is decoded as stored.
        txtNewUserPassword.Text = base64Decode(strEnteredPassword)
        txtGroups.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID, "Groups", "")
        cboName.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Name", "")
        cboFullName.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "FullName", "")
        cboEmail.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Email", "")
        cboCustom1.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Custom1", "")
        cboCustom2.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Custom2", "")
        cboCustom3.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Custom3", "")
        cboLocation.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Location", "")
        cboPhone.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Phone", "")
        cboExtension.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Extension", "")
        cboFax.Text = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & strJobID & "\ADMapping", "Fax", "")


    End Sub

    Private Sub btnSaveJob_Click(sender As Object, e As EventArgs) Handles btnSaveJob.Click
        Dim blnChecked As Boolean = False
        ' Password rules are at least 12 characters, one uppercase, one lowercase, and one digit
        ' or punctuation mark: "Winter2024pass" passes, "winter2024pass" fails for lack of an
        ' uppercase letter.
        If ValidatePassword(txtNewUserPassword.Text, 12, 1, 1, 1) Then
            ' At least one database must be checked; SaveJob itself does not test this.
            For Each liDB As ListViewItem In lvDatabases.Items
                If liDB.Checked Then
                    blnChecked = True
                    Exit For
                End If
            Next
            If Not blnChecked Then
                MessageBox.Show("Please select at least one iManage database for the import")
            Else
                If SaveJob(txtJobName.Text) Then
                    MessageBox.Show("Job Saved", "AD Sync Manager")
                End If
            End If
        Else
            MessageBox.Show("Pasword does not mean minimum requirements, at least 12 characters, at least 1 uppercase letter, at least 1 lowercase letter, at least 1 number or special character")
        End If
    End Sub
    Private Sub mnuRename_Click(sender As Object, e As EventArgs) Handles mnuRename.Click
        RenameJob()
    End Sub
    ''' <summary>
    ''' Writes every job field under a subkey named jobName, which Registry.SetValue creates if
    ''' absent, so a new name makes a new job. It requires a job name in the form and both Name and
    ''' FullName mappings, refreshes the job list and returns True only after writing. On a missing
    ''' mapping it switches to the mapping tab and returns False.
    ''' </summary>
    Private Function SaveJob(jobName As String) As Boolean
        Dim strDatabase As String = ""
        Dim strEnteredPassword As String
        If txtJobName.Text <> "" Then
            If cboName.Text <> "" And cboFullName.Text <> "" Then
                'save options
                If chkEnabled.Checked Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "Enabled", "Y")
                Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "Enabled", "N")
                End If
                If chkPreventNOSOverwriting.Checked Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "PreventNOSOverwriting", "Y")
                Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "PreventNOSOverwriting", "N")
                End If
                If chkRemoveWrongMembers.Checked Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "RemoveWrongMembers", "Y")
                Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "RemoveWrongMembers", "N")
                End If
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "ADServer", txtDomain.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "Port", txtPort.Text)
                ' Checked database names are joined with commas in list order: checked DB1 and DB3
                ' give "DB1,DB3", which LoadJob splits again.
                For Each liDB As ListViewItem In lvDatabases.Items
                    If liDB.Checked Then
                        If strDatabase = "" Then
                            strDatabase = liDB.Text
                        Else
                            strDatabase = strDatabase & "," & liDB.Text
                        End If
                    End If
                Next
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "Database", strDatabase)

                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "Users", txtUsers.Text)
                If chkExternalUsers.Checked Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "ExternalUsers", "Y")
                Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "ExternalUsers", "N")
                End If
                If chkCheckForDisabledADUsers.Checked Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "CheckForDisabledADUsers", "Y")
                Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "CheckForDisabledADUsers", "N")
                End If
                If chkClearEmalforDisabledUsers.Checked Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "ClearEmailAddressForDisabledUsers", "Y")
                Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "ClearEmailAddressForDisabledUsers", "N")
                End If

                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "DefaultDatabase", txtDefaultDatabase.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "DocFileServer", txtDefaultFileServer.Text)
                strEnteredPassword = base64Encode(txtNewUserPassword.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "NewUserPassword", strEnteredPassword)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName, "Groups", txtGroups.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Custom1", cboCustom1.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Custom2", cboCustom2.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Custom3", cboCustom3.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Email", cboEmail.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Name", cboName.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "FullName", cboFullName.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Location", cboLocation.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Phone", cboPhone.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Extension", cboExtension.Text)
                Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TorneFen\ADSyncService\" & jobName & "\ADMapping", "Fax", cboFax.Text)
                ' Reload so a newly created job appears and the tick or cross reflects the saved
                ' Enabled state.
                LoadJobs()
                Return True
            Else
                MessageBox.Show("Please enter the Active directory mappings", "AD Sync Manager")
                Me.tabJob.SelectedTab = TabADMapping
            End If
        Else
            MessageBox.Show("Please enter a job name", "AD Sync Manager")
            txtJobName.Focus()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Renames by saving the form's current fields under the new name and then deleting the old
    ''' subkey tree; the form holds the old job because the right-click that opened the menu loaded
    ''' it. Cancelling the input box returns "" and does nothing.
    ''' </summary>
    Private Sub RenameJob()
        Dim li As ListViewItem = Nothing
        Dim strNewJobName As String
        If lvJobs.SelectedItems.Count > 0 Then li = lvJobs.SelectedItems(0)
        If li IsNot Nothing Then
            strNewJobName = InputBox("Job Name", "Rename Job", li.Text)
            ' A rename that differs only in case is refused because registry key names ignore
            ' case: the save would hit the same key and the delete would then remove it.
            If strNewJobName <> "" AndAlso strNewJobName.ToUpper <> li.Text.ToUpper Then
                ' The old job is deleted only if the save succeeded, so a failed validation keeps
                ' the original job.
                If SaveJob(strNewJobName) Then
                    DeleteJob(li.Text)
                    LoadJobs()
                    ClearJobFields()
                End If
            End If
        End If
    End Sub

    Private Sub mnuNewJob_Click(sender As Object, e As EventArgs) Handles mnuNewJob.Click
        ClearJobFields()
    End Sub

    ''' <summary>
    ''' Resets the job tab to the values used for a new job; the defaults match the ones LoadJob
    ''' uses when a value is missing.
    ''' </summary>
    Private Sub ClearJobFields()
        txtJobName.Text = ""
        chkEnabled.Checked = True
        txtDomain.Text = ""
        txtPort.Text = ""
        For Each lvItem As ListViewItem In lvDatabases.Items
            lvItem.Checked = False
        Next
        txtUsers.Text = ""
        chkExternalUsers.Checked = False
        txtDefaultDatabase.Text = ""
        txtDefaultFileServer.Text = "DEFSERVER"
        txtNewUserPassword.Text = ""
        txtGroups.Text = ""
        cboName.Text = ""
        cboFullName.Text = ""
        cboEmail.Text = ""
        cboCustom1.Text = ""
        cboCustom2.Text = ""
        cboCustom3.Text = ""
        cboLocation.Text = ""
        cboPhone.Text = ""
        cboExtension.Text = ""
        cboFax.Text = ""
        chkRemoveWrongMembers.Checked = True
        chkPreventNOSOverwriting.Checked = False
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        LoadDefaults()
    End Sub

    ''' <summary>
    ''' Fills only the five most common mappings with standard Active Directory attribute names; the
    ''' other mapping combos keep what they had.
    ''' </summary>
    Private Sub LoadDefaults()
        cboName.Text = "SAMAccountName"
        cboFullName.Text = "displayName"
        cboEmail.Text = "mail"
        cboLocation.Text = "physicalDeliveryOfficeName"
        cboPhone.Text = "telephoneNumber"
    End Sub
    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click
        Dim li As ListViewItem = Nothing
        If lvJobs.SelectedItems.Count > 0 Then li = lvJobs.SelectedItems(0)
        If li IsNot Nothing Then
            ' Deletes only after a Yes; the job fields stay on screen after deletion until another
            ' job is loaded or the fields are cleared.
            If MessageBox.Show(Me, "Delete job " & li.Text & "?", "AD Sync Manager", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                DeleteJob(li.Text)
                LoadJobs()
            End If

        End If
        li = Nothing
    End Sub

    ''' <summary>
    ''' Removes the job's subkey together with its ADMapping subkey. DeleteSubKeyTree throws if the
    ''' subkey does not exist, and nothing here catches it.
    ''' </summary>
    Private Sub DeleteJob(jobname As String)
        Dim settings As RegistryKey
        settings = Registry.LocalMachine.OpenSubKey(APPREG, True)
        'Delete the job tree
        settings.DeleteSubKeyTree(jobname)
        settings = Nothing
    End Sub
    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        ' Clearing only the name keeps every other field, so saving with a new name writes a copy
        ' of the job under a new subkey.
        txtJobName.Text = ""
    End Sub

    Private Sub btnLogFile_Click(sender As Object, e As EventArgs)
        FolderBrowserDialog1.ShowDialog()
        txtLogFile.Text = FolderBrowserDialog1.SelectedPath
    End Sub

    ''' <summary>
    ''' Connection test: get a token, call the absolute "&lt;server&gt;/api" to read the user's
    ''' customer_id, build customerendpoint from it, then list databases. The order matters because
    ''' GetDatabases calls a relative endpoint that needs customerendpoint. The token is cleared at
    ''' the end in every case.
    ''' </summary>
    Private Sub BtnTest_Click(sender As Object, e As EventArgs) Handles BtnTest.Click
        Dim endpoint As String
        Dim result As Object
        x_auth_token = ""
        Me.Cursor = Cursors.WaitCursor
        x_auth_token = LoginOAuth()
        Me.Cursor = Cursors.Default
        If x_auth_token <> "" Then
            MessageBox.Show("Connected to worksite server " & txtWorksiteServer.Text, "AD Sync Manager")
            endpoint = txtWorksiteServer.Text & "/api"
            result = RestCall(endpoint, "Get", "")
            If result IsNot Nothing Then
                ' For customer_id 7 this gives "<server>/work/api/v2/customers/7", to which
                ' RestCall appends relative paths such as "/libraries".
                customerendpoint = txtWorksiteServer.Text & "/work/api/v2/customers/" & result("data")("user")("customer_id")
                GetDatabases()
                ' bolConnected becomes True only when the customer lookup returned a result; a
                ' token without that result leaves it unchanged.
                bolConnected = True
            End If
        Else
            bolConnected = False
            MessageBox.Show("Failed to connect to worksite server " & txtWorksiteServer.Text)
        End If
        IMLogout()
    End Sub

    ''' <summary>
    ''' Replaces lvDatabases with one checkable item per entry of the "data" array from the
    ''' libraries endpoint, using each entry's id. It must run while x_auth_token and
    ''' customerendpoint are set.
    ''' </summary>
    Private Sub GetDatabases()
        Dim endpoint As String
        Dim result As Object
        Dim databases As Object
        Try
            lvDatabases.Items.Clear()
            endpoint = "/libraries"
            result = RestCall(endpoint, "GET", "")
            If result IsNot Nothing Then
                If result.containsKey("data") Then
                    result = result("data")
                    ' DeserializeObject turns a JSON array into an object array whose elements are
                    ' dictionaries, so each element is indexed by "id".
                    For Each databases In result
                        lvDatabases.Items.Add(databases("id"))
                    Next
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error in GetDatabases: " & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Sends an authenticated JSON request and returns the deserialized reply: a dictionary for a
    ''' JSON object, an array for a JSON array. Any error, including an HTTP error status, returns
    ''' Nothing, which callers test for.
    ''' </summary>
    Public Function RestCall(endpoint As String, method As String, Optional jsonstring As String = "") As Object
        Try
            Dim myHttpWebRequest As Net.HttpWebRequest
            Net.ServicePointManager.Expect100Continue = True
            ' This sets the protocol for the whole process, so every later web request here,
            ' including the license download, uses TLS 1.2.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' Endpoints that already start with "http" are used as given; anything else is treated
            ' as a path under customerendpoint.
            If endpoint.StartsWith("http") Then
                myHttpWebRequest = Net.WebRequest.CreateHttp(endpoint)
            Else
                myHttpWebRequest = Net.WebRequest.CreateHttp(customerendpoint & endpoint)
            End If
            myHttpWebRequest.Method = method
            myHttpWebRequest.Accept = "*/*"
            myHttpWebRequest.Headers("X-Auth-Token") = x_auth_token
            myHttpWebRequest.ContentType = "application/json"
            ' A body is written only when JSON text is given, so GET calls send no ContentLength
            ' and no body.
            If jsonstring <> "" Then
                Dim byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonstring)
                myHttpWebRequest.ContentLength = byteData.Length
                Dim newStream As IO.Stream = myHttpWebRequest.GetRequestStream
                newStream.Write(byteData, 0, byteData.Length)
                newStream.Close()
            End If
            Dim myHttpWebResponse As Net.HttpWebResponse = myHttpWebRequest.GetResponse()
            Dim sr As New IO.StreamReader(myHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
            jsonstring = sr.ReadToEnd
            myHttpWebResponse.Close()
            Return New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(jsonstring)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Ends the session on this side only by forgetting the token; no request is sent to the
    ''' server.
    ''' </summary>
    Public Sub IMLogout()
        Try
            x_auth_token = ""
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnLookupUsers_Click(sender As Object, e As EventArgs) Handles btnLookupUsers.Click
        If txtDomain.Text <> "" And txtPort.Text <> "" Then
            ' The lookup form gets the server and port before it is shown; its Result text, if not
            ' empty, replaces the Users box.
            frmLookup.ADServer = txtDomain.Text
            frmLookup.Port = txtPort.Text
            frmLookup.ShowDialog()
            If frmLookup.Result <> "" Then
                txtUsers.Text = frmLookup.Result
            End If
        Else
            MessageBox.Show("Please enter an Active Directory Domain Server name and port number", "AD Sync Manager")
        End If
        ' Setting the default form instance to Nothing discards it, so the next lookup starts with
        ' a fresh form.
        frmLookup = Nothing
    End Sub

    Private Sub btnLookupGroups_Click(sender As Object, e As EventArgs) Handles btnLookupGroups.Click
        If txtDomain.Text <> "" And txtPort.Text <> "" Then
            ' Same lookup as for users, but the result replaces the Groups box.
            frmLookup.ADServer = txtDomain.Text
            frmLookup.Port = txtPort.Text
            frmLookup.ShowDialog()
            If frmLookup.Result <> "" Then
                txtGroups.Text = frmLookup.Result
            End If
        Else
            MessageBox.Show("Please enter an Active Directory Domain Server name and port number", "AD Sync Manager")
        End If
        frmLookup = Nothing
    End Sub

    Private Sub btnLogFile_Click_1(sender As Object, e As EventArgs) Handles btnLogFile.Click
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtLogFile.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub numMax_ValueChanged(sender As Object, e As EventArgs) Handles numMax.ValueChanged
        ' The value is in kilobytes and is shown in MB by dividing by 1000: 10000 gives "10 MB"
        ' and 2500 gives "2.5 MB".
        lblMb.Text = (numMax.Value / 1000).ToString.Trim & " MB"
    End Sub

    ''' <summary>
    ''' Despite the name, protects the UTF-8 bytes with DPAPI in machine scope and Base64-encodes
    ''' the result, so the stored value can be unprotected only on this machine. Errors are rethrown
    ''' with a prefixed message.
    ''' </summary>
    Private Function base64Encode(ByVal sData As String) As String
        Try

            Dim encData_byte As Byte() = New Byte(sData.Length - 1) {}
            ' The passwords are protected for this machine (DPAPI) before they go to the registry
            encData_byte = System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(sData), Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
            Dim encodedData As String = Convert.ToBase64String(encData_byte)
            Return encodedData
        Catch ex As Exception
            Throw New Exception("Error in base64Encode" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses base64Encode: Base64 to bytes, then a DPAPI unprotect, then UTF-8 to text. Invalid
    ''' Base64 throws FormatException before the unprotect is tried, and callers must handle that.
    ''' </summary>
    Public Function base64Decode(ByVal sData As String) As String
        Dim encoder As New System.Text.UTF8Encoding()
        Dim utf8Decode As System.Text.Decoder = encoder.GetDecoder()

        Dim todecode_byte As Byte() = Convert.FromBase64String(sData)
        ' A password saved before it was protected, or none, is read as it stands
        Try
            todecode_byte = System.Security.Cryptography.ProtectedData.Unprotect(todecode_byte, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
        Catch ex As System.Security.Cryptography.CryptographicException
        End Try
        ' The decoder counts the characters first so the char array is exactly the size GetChars
        ' fills.
        Dim charCount As Integer = utf8Decode.GetCharCount(todecode_byte, 0, todecode_byte.Length)
        Dim decoded_char As Char() = New Char(charCount - 1) {}
        utf8Decode.GetChars(todecode_byte, 0, todecode_byte.Length, decoded_char, 0)
        Dim result As New [String](decoded_char)

        Return result
    End Function

    ''' <summary>
    ''' Selecting the Jobs tab before a successful connection test sends the user back to the
    ''' settings tab, because the database list a job needs is filled only by that test.
    ''' </summary>
    Private Sub TabApp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabApp.SelectedIndexChanged
        If TabApp.SelectedTab Is TabJobs Then
            If bolConnected Then
                TabApp.SelectedTab = TabJobs
            Else
                TabApp.SelectedTab = tabSettings
                MessageBox.Show("Please connect to iManage system before configuring jobs")

            End If
        End If
    End Sub
    ''' <summary>
    ''' Counts regex matches per character class and fails at the first rule not met. The last class
    ''' accepts digits as well as punctuation, so numSpecial covers either kind. Len treats Nothing
    ''' as length 0.
    ''' </summary>
    Public Function ValidatePassword(ByVal pwd As String, Optional ByVal minLength As Integer = 12, Optional ByVal numUpper As Integer = 1, Optional ByVal numLower As Integer = 1, Optional ByVal numSpecial As Integer = 1) As Boolean
        Dim upper As New Regex("[A-Z]")
        Dim lower As New Regex("[a-z]")
        Dim number As New Regex("[0-9!#\$%&'\(\)\*\+,\-\./:;<=>@\[\]\^_\{\|\}~`""]")

        If Len(pwd) < minLength Then Return False
        If upper.Matches(pwd).Count < numUpper Then Return False
        If lower.Matches(pwd).Count < numLower Then Return False
        If number.Matches(pwd).Count < numSpecial Then Return False
        Return True
    End Function


    Private Sub PictureBox1_MouseHover(sender As Object, e As EventArgs) Handles PictureBox1.MouseHover
        ' Assigning Nothing gives the null character, which shows the text plainly while the
        ' pointer is over the picture; MouseLeave masks it again.
        txtNewUserPassword.PasswordChar = Nothing
    End Sub

    Private Sub PictureBox1_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox1.MouseLeave
        txtNewUserPassword.PasswordChar = "*"
    End Sub
End Class
