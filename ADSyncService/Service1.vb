Option Compare Text

Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows.Forms
Imports System.DirectoryServices
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization


Public Class Service1
    ''' <summary>
    ''' Bit 2 of userAccountControl marks a disabled account. Tests use And, so 514 (512 + 2) And 2
    ''' gives 2 and counts as disabled, while 512 And 2 gives 0 and counts as enabled.
    ''' </summary>
    Private Const UF_ACCOUNTDISABLE As Integer = 2

    ''' <summary>
    ''' Polling timer created in StartProcessing. TimerFired resets its Interval from the registry
    ''' on each tick and turns it off after a run without a license.
    ''' </summary>
    Private t As Timers.Timer
    ''' <summary>
    ''' Log writer shared by every method through WriteLog. While it is Nothing, WriteLog does
    ''' nothing. SetLogFile replaces it when the file has grown past the size limit.
    ''' </summary>
    Private f As StreamWriter
    ''' <summary>
    ''' Busy flag that SyncProcess holds for a whole run. TimerFired and SyncProcess both skip work
    ''' while it is True.
    ''' </summary>
    Private bolProcessing As Boolean
    ''' <summary>
    ''' Log path without the ".txt" extension. The live file is strLogfile &amp; ".txt", and rotated
    ''' copies insert "_" plus a timestamp before the extension.
    ''' </summary>
    Public strLogfile As String
    ''' <summary>
    ''' Registry.GetValue needs the full key name, so settings are read from REGLOC &amp; "\" &amp;
    ''' APPREG. Each job lives in a subkey below APPREG named by its job ID.
    ''' </summary>
    Public Const REGLOC = "HKEY_LOCAL_MACHINE"
    Public Const APPREG = "Software\TorneFen\ADSyncService"
    Dim strDB As String = ""
    ''' <summary>
    ''' Names of AD groups already expanded by MembersOfADSGroup. It must be a fresh Collection
    ''' before each top-level call; otherwise For Each over Nothing throws and the member list comes
    ''' back as Nothing.
    ''' </summary>
    Dim colGroups As Collection
    ''' <summary>
    ''' Token from LoginOAuth that RestCall sends in the X-Auth-Token header. An empty value makes
    ''' ProcessJob skip all sync work.
    ''' </summary>
    Public x_auth_token As String = ""
    ''' <summary>
    ''' Base URL that RestCall puts in front of every relative endpoint. SyncProcess sets it from
    ''' the customer_id returned by the server's /api call.
    ''' </summary>
    Public customerendpoint As String
    ''' <summary>
    ''' client_id and client_secret are appended to the OAuth form body in LoginOAuth without URL
    ''' encoding.
    ''' </summary>
    Private client_id As String = "YOUR_CLIENT_ID"
    Private client_secret As String = "YOUR_CLIENT_SECRET"
    Private bolJobFinished As Boolean
    ''' <summary>
    ''' Key for decrypting the license file downloaded from onlinelicensefile. The local copy of the
    ''' license uses clientdomain as its key instead.
    ''' </summary>
    Private onlineencryptionpassword As String = "YOUR_LICENSE_ENCRYPTION_PASSWORD"
    Private onlinelicensefile As String = "http://www.licensefiles.example/public/encodedlicense.xml"
    Private onlinexsdfile As String = "http://www.licensefiles.example/public/encodedlicense.xsd"
    ''' <summary>
    ''' Set on every TimerFired. When it is False, SyncProcess handles only the first job subkey,
    ''' SyncIManageGroup and APISyncUsers handle only the first library, and the timer is switched
    ''' off after the run.
    ''' </summary>
    Private bolLicensedADSync As Boolean = False
    Private ADSynclicensestatus As String
    ''' <summary>
    ''' Domain name that license entries are matched against and that serves as the key for the
    ''' local license copy. It comes from the machine's domain or from the testdomain registry
    ''' value.
    ''' </summary>
    Private clientdomain As String

    'stats
    Dim countUsersAdded As Integer
    ''' <summary>
    ''' countUsersAdded, countUsersNotAdded and countUsersUpdated restart at zero for each library
    ''' in APISyncUsers. countUsersInADGroup is set once by SyncUsers and logged unchanged for every
    ''' library.
    ''' </summary>
    Dim countUsersNotAdded As Integer
    Dim countUsersInADGroup As Integer
    Dim countUsersUpdated As Integer

    ''' <summary>
    ''' Per-group counters that are reset at the top of SyncMembers and logged at its end, so their
    ''' values only have meaning within one SyncMembers call.
    ''' </summary>
    Dim countGroupUsersAddedToDMSGroup As Integer
    Dim countGroupUsersRemovedFromDMSGroupNormal As Integer
    Dim countGroupUsersRemovedFromDMSGroupIntExt As Integer
    Dim countGroupUsersKeptInDMSGroupIntExt As Integer
    Dim countGroupUsersNotAddedToDMSGroup As Integer
    Dim countGroupDMSGroupMembership As Integer
    Dim countGroupADGroupMembership As Integer

    ''' <summary>
    ''' Waits 10 seconds here, StartProcessing waits another 10, and the timer's first tick comes 30
    ''' seconds after that. The first sync therefore starts about 50 seconds after the service
    ''' starts.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Threading.Thread.Sleep(10000)
        StartProcessing()
    End Sub
    ''' <summary>
    ''' Closing f and setting it to Nothing turns later WriteLog calls into no-ops. The timer is
    ''' left running.
    ''' </summary>
    Protected Overrides Sub OnStop()
        bolProcessing = False
        f.Close()
        f = Nothing
    End Sub

    ''' <summary>
    ''' Opens the log writer f in the folder named by the LogDirectory registry value (default: the
    ''' program folder), deletes old logs, and then either appends to an existing
    ''' ADSyncServiceLog.txt or starts a new one with a header. Any failure goes to the Windows
    ''' event log, because the file log is not available at that point.
    ''' </summary>
    Private Sub CreateLogFile()
        Try
            strLogfile = Registry.GetValue(REGLOC & "\" & APPREG, "LogDirectory", Application.StartupPath)
            Dim info As DirectoryInfo
            ' With an empty LogDirectory, the base name becomes ADSyncService in the program
            ' folder instead of ADSyncServiceLog inside a configured folder.
            If strLogfile = "" Then
                strLogfile = Application.StartupPath & "\ADSyncService"
                info = New DirectoryInfo(strLogfile)
            Else
                If Directory.Exists(strLogfile) = False Then
                    Directory.CreateDirectory(strLogfile)
                End If
                info = New DirectoryInfo(strLogfile)
                ' Avoids a doubled or missing separator: "D:\Logs\" and "D:\Logs" both give
                ' "D:\Logs\ADSyncServiceLog".
                If strLogfile.EndsWith("\") Then
                    strLogfile = strLogfile & "ADSyncServiceLog"
                Else
                    strLogfile = strLogfile & "\ADSyncServiceLog"
                End If
            End If

            ' Remove log files older than 100 days
            Try
                ' Age is counted in whole days, so a file last written 100 days and 23 hours ago
                ' has Days = 100 and is kept. Extension.Equals is case-sensitive, so only
                ' lowercase ".txt" files qualify. Any error in this loop is ignored so that
                ' pruning never stops the log from opening.
                For Each logFile As FileInfo In info.GetFiles
                    If logFile.Extension.Equals(".txt") AndAlso logFile.Name.StartsWith("ADSyncServiceLog") AndAlso (Now - logFile.LastWriteTime).Days > 100 Then
                        logFile.Delete()
                    End If
                Next
            Catch ex As Exception
            End Try
            ' An existing file is opened for append, and SetLogFile then checks its size and may
            ' rotate it at once. A new file gets the install folder and program version as its
            ' first lines.
            If File.Exists(strLogfile & ".txt") = True Then
                f = New StreamWriter(strLogfile & ".txt", True)
                SetLogFile()
            Else
                f = New StreamWriter(strLogfile & ".txt", False)
                WriteLog(True, "Install Directory: " & Application.StartupPath, False)
                WriteLog(True, "Application Version : " + Application.ProductVersion.ToString, False)
            End If
            f.AutoFlush = True
        Catch ex As Exception
            ' Keeps the stack-trace text after the first ":line ", which starts with the line
            ' number. When the trace has no line information, IndexOf gives -1 and Substring(5)
            ' drops only the first five characters. The same pattern repeats in every handler
            ' below.
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            EventLog1.WriteEntry("ERROR: in CreateLogFile: Line number " & output & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rotation check. It is called only from StartProcessing and from CreateLogFile when an
    ''' existing log is reopened, so the size is checked at startup and not after each write. With
    ''' no writer it creates one; otherwise it compares the stream length with MaxLogSizeKb.
    ''' </summary>
    Private Sub SetLogFile()
        If f Is Nothing Then
            CreateLogFile()
        Else
            Dim fileSize As Long = f.BaseStream.Length
            Dim maxsize As Long
            Try
                ' max log size is in kb in registry
                maxsize = CType(Registry.GetValue(REGLOC & "\" & APPREG, "MaxLogSizeKb", 10000), Long)
                ' The registry value is multiplied by 1000, not 1024, so the default 10000 gives
                ' 10,000,000 bytes. A non-numeric value makes CType throw and falls back to the
                ' same 10,000,000.
                maxsize = maxsize * 1000
            Catch ex As Exception
                maxsize = 10000000 ' 10 meg
            End Try

            If fileSize > maxsize Then
                f.Close()
                ' Renames the full log to base_YYYYMMDDhhmmss.txt with zero-padded fields.
                ' CreateLogFile then finds no ADSyncServiceLog.txt and starts a new file with a
                ' header.
                File.Move(strLogfile & ".txt", strLogfile & "_" & Date.Now.Year.ToString & Date.Now.Month.ToString.PadLeft(2, "0"c) & Date.Now.Day.ToString.PadLeft(2, "0"c) _
                    & Date.Now.Hour.ToString.PadLeft(2, "0"c) & Date.Now.Minute.ToString.PadLeft(2, "0"c) & Date.Now.Second.ToString.PadLeft(2, "0"c) & ".txt")
                CreateLogFile()
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a further 10-second wait, opens the log and starts a 30-second auto-reset timer.
    ''' TimerFired replaces that interval with the registry value on its first tick.
    ''' </summary>
    Private Sub StartProcessing()
        Threading.Thread.Sleep(10000)
        Try
            SetLogFile()
            t = New Timers.Timer(30000)
            AddHandler t.Elapsed, AddressOf TimerFired
            With t
                .AutoReset = True
                .Enabled = True
                .Start()
            End With
        Catch ex As Exception
            EventLog1.WriteEntry("Error in StartProcessing: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "licensed", "expired" or "nolicense" for licenseproduct and clientdomain. It fills
    ''' expirydate and location ("online", "local" or "missing") by reference. The online file is
    ''' tried first. The AppData copy is read only when the online check left "nolicense" and
    ''' forceonline is False. A valid online result also refreshes that copy through
    ''' CheckLicenseXML.
    ''' </summary>
    Private Function CheckEncodedLicense(ByRef licenseproduct As String, ByRef expirydate As Date, ByRef location As String, ByVal forceonline As Boolean) As String
        Dim ds As New DataSet
        Dim localencodedfile As String = Environ("Appdata") & "\ADSyncService\encodedlicense.xml"
        Dim localxsdfile As String = Application.StartupPath & "\encodedlicense.xsd"
        Dim strText, strDecodedText As String
        strDecodedText = ""
        Dim myFileStreamReader As StreamReader
        Dim myFileStream, myFileStreamXSD As Stream
        Dim WebRequest As HttpWebRequest
        Dim WebRequestXSD As HttpWebRequest
        Dim WebResponse As HttpWebResponse
        Dim WebResponseXSD As HttpWebResponse
        Dim correctdomain As Boolean = False
        Dim licensestatus As String = "nolicense"

        'look for online file
        Try
            ' location is set before each attempt so that CheckLicenseXML, which receives it by
            ' reference, knows whether it should write the local copy.
            location = "online"
            WebRequest = CType(System.Net.WebRequest.Create(onlinelicensefile), HttpWebRequest)
            WebRequestXSD = CType(System.Net.WebRequest.Create(onlinexsdfile), HttpWebRequest)

            WebResponse = CType(WebRequest.GetResponse(), HttpWebResponse)
            WebResponseXSD = CType(WebRequestXSD.GetResponse(), HttpWebResponse)
            If WebResponse.StatusCode = System.Net.HttpStatusCode.OK Then
                ' Retrieve the response streams
                myFileStream = WebResponse.GetResponseStream()
                myFileStreamXSD = WebResponseXSD.GetResponseStream()

                myFileStreamReader = New StreamReader(myFileStream)
                strText = myFileStreamReader.ReadToEnd()

                'decrypt the text
                Dim objEncrypt As New Encrypt(onlineencryptionpassword)
                ' Decrypts with the fixed online key. The schema stream is loaded into this
                ' method's own DataSet, which is not passed to CheckLicenseXML.
                strDecodedText = objEncrypt.DecryptData((strText))
                ds.ReadXmlSchema(myFileStreamXSD)
            Else
                location = "missing"
                strDecodedText = ""
                Throw New Exception("Could Not retrieve document from the URL, response code:  " & WebResponse.StatusCode)
            End If
            correctdomain = CheckLicenseXML(licenseproduct, strDecodedText, expirydate, location, licensestatus)
        Catch ex As Exception
            ' Any failure in the online attempt (network, decryption, parsing) leaves
            ' licensestatus as whatever CheckLicenseXML set, or "nolicense" if it never ran, so
            ' the local fallback below can still run.
            location = "missing"
            strDecodedText = ""
            correctdomain = False
        End Try

        'look for local file
        If licensestatus = "nolicense" Then
            ' The local fallback runs only when the status is still "nolicense"; an "expired"
            ' status found online is not retried locally. Option Compare Text makes the status
            ' comparison ignore case.
            If (File.Exists(localencodedfile) = True And File.Exists(localxsdfile) = True) And forceonline = False Then
                Try
                    location = "local"
                    myFileStreamReader = My.Computer.FileSystem.OpenTextFileReader(localencodedfile)
                    strText = myFileStreamReader.ReadToEnd()
                    myFileStreamReader.Close()

                    'decrypt the text
                    Dim objEncrypt As New Encrypt(clientdomain)
                    ' The local copy is decrypted with clientdomain as its key, which is the same
                    ' key DownloadLocalLicenseFile uses to encrypt it.
                    strDecodedText = objEncrypt.DecryptData((strText))
                    ds.ReadXmlSchema(localxsdfile)
                    correctdomain = CheckLicenseXML(licenseproduct, strDecodedText, expirydate, location, licensestatus)
                Catch ex As Exception
                    location = "missing"
                    strDecodedText = ""
                    correctdomain = False
                End Try
            End If
        End If

        Return licensestatus
    End Function

    ''' <summary>
    ''' Loads the decrypted XML into a DataSet and finds the Domain row whose DomainName equals
    ''' clientdomain, ignoring case. Under that row it finds the Product row whose ProductName
    ''' matches. It returns True with status "licensed" only when that product's expiry date is
    ''' still in the future. status starts as "nolicense", so a missing domain or product yields
    ''' "nolicense" and a past date yields "expired".
    ''' </summary>
    Private Function CheckLicenseXML(ByVal licenseproduct As String, ByVal decodedtext As String, ByRef expirydate As Date, ByRef location As String, ByRef status As String) As Boolean
        Dim ds As New DataSet
        Dim expirydatestr As String
        Dim strday As String
        Dim strmonth As String
        Dim stryear As String
        Dim correctdomain As Boolean
        Try
            correctdomain = False
            status = "nolicense"
            If decodedtext <> "" Then
                Dim stringReader As New System.IO.StringReader(decodedtext)
                Dim xmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(stringReader)

                ds.ReadXml(xmlReader)
                Dim dtDomains As DataTable = ds.Tables("Domain")

                For Each rowDomain As DataRow In dtDomains.Rows
                    'domains have been checked earlier - there is only one domain
                    If clientdomain.ToUpper = rowDomain("DomainName").toupper Then
                        'check for only the correct product
                        For Each rowProduct In rowDomain.GetChildRows("Domain_Product")
                            ' "Domain_Product" is the relation that ReadXml creates for Product
                            ' elements nested inside Domain, so GetChildRows returns only this
                            ' domain's products.
                            If (rowProduct("ProductName").toupper = licenseproduct.ToUpper) Then
                                'valid product
                                expirydatestr = rowProduct("expirydate")
                                ' expirydate is read as day/month/year, so "5/3/yyyy" gives day 5
                                ' and month 3. Fewer than three fields, or non-numeric parts,
                                ' throw. The outer Catch then sets location to "missing" and
                                ' status stays "nolicense".
                                strday = expirydatestr.Split("/")(0)
                                strmonth = expirydatestr.Split("/")(1)
                                stryear = expirydatestr.Split("/")(2)
                                expirydate = New Date(CType(stryear, Integer), CType(strmonth, Integer), CType(strday, Integer))
                                ' The parsed date is at midnight, so on the expiry day itself the
                                ' license already counts as expired at any time of day.
                                If expirydate > Now Then
                                    'write a copy of licenses to Local App data. Overwrite existing copies
                                    If location = "online" Then
                                        'write to the file
                                        DownloadLocalLicenseFile(ds)
                                    End If

                                    correctdomain = True
                                    status = "licensed"
                                Else
                                    'license expired
                                    status = "expired"
                                End If
                                ' Only the first matching product under the first matching domain
                                ' is examined. Any later duplicates are ignored.
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            location = "missing"
        End Try
        Return correctdomain
    End Function

    ''' <summary>
    ''' Writes an encrypted copy of the license, cut down to the client domain, to the AppData path
    ''' that CheckEncodedLicense reads as its fallback. Failures are ignored and write nothing to
    ''' the log.
    ''' </summary>
    Private Sub DownloadLocalLicenseFile(ByVal ds As DataSet)
        Dim dsnew As New DataSet
        Dim dtProducts As DataTable = New DataTable()
        Dim dtFeatures As DataTable = New DataTable()
        Dim strText, encodedString As String
        Try

            'make a copy of the license
            dsnew = ds.Copy
            ' ds.Copy copies both schema and data, so removing rows here leaves the caller's
            ' DataSet unchanged.
            Dim dtDomain As DataTable = dsnew.Tables("Domain")
            'cleanup dataset remove all except client domain and product
            'remove other domains
            For rowno As Integer = dtDomain.Rows.Count - 1 To 0 Step -1
                ' Walks backwards so that removing a row does not shift the indexes still to be
                ' visited. For example, with three rows, removing row 2 leaves rows 0 and 1 where
                ' they were.
                If clientdomain.ToUpper <> dtDomain.Rows(rowno).Item("DomainName").toupper Then
                    dtDomain.Rows.Remove(dtDomain.Rows(rowno))
                End If
            Next
            'write to XML file
            Dim stype As System.IO.StringWriter = New System.IO.StringWriter
            ' IgnoreSchema writes only the data elements, with no inline schema, and that text is
            ' what gets encrypted.
            dsnew.WriteXml(stype, XmlWriteMode.IgnoreSchema)
            strText = stype.ToString
            'encrypt it
            Dim objEncrypt As New Encrypt(clientdomain)
            encodedString = objEncrypt.EncryptData((strText))

            'now write string to xml file
            Dim objWriter As New System.IO.StreamWriter(Environ("Appdata") & "\ADSyncService\encodedlicense.xml")
            objWriter.Write(encodedString)
            objWriter.Close()
        Catch ex As Exception
            'do nowt
        End Try
    End Sub

    ''' <summary>
    ''' On each tick that finds no run in progress, this reads the interval, resolves the domain,
    ''' checks the license and calls SyncProcess. Errors are logged and the timer keeps running,
    ''' unless the unlicensed branch below has already switched it off.
    ''' </summary>
    Private Sub TimerFired(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)

        Dim interval As String
        Dim intInterval As Long
        Dim licensedate As Date
        Dim licenselocation As String = ""
        Dim strtest As String = ""

        Try
            ' Timers.Timer raises Elapsed on thread-pool threads, so a tick can arrive while an
            ' earlier tick is still syncing. Such a tick returns here without doing anything.
            If Not bolProcessing Then
                ' get interval
                interval = Registry.GetValue(REGLOC & "\" & APPREG, "IntervalInSeconds", "60")
                If IsNumeric(interval) = True Then
                    ' Seconds may be fractional: "1.5" gives 1500 ms. A non-numeric value such as
                    ' "abc" gives 60000 ms and writes "60" back to the registry.
                    intInterval = CLng(CDbl(interval) * 1000)
                Else
                    intInterval = 60000
                    interval = "60"
                    Registry.SetValue(REGLOC & "\" & APPREG, "IntervalInSeconds", interval)
                End If
                WriteLog(True, "==========================================================================", False)
                WriteLog(True, "Timer Fired, intervals of " & interval & " seconds", False)

                'check for test domain
                strtest = CType(Registry.GetValue(REGLOC & "\" & APPREG, "testdomain", CType("", String)), String)

                ' A non-empty testdomain value replaces the machine's domain for the license
                ' check. Further down it also forces the unlicensed path, whatever the check
                ' returns.
                If strtest = "" Then
                    clientdomain = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.DomainName
                    WriteLog(True, "Checking ADSync license for domain " & clientdomain, False)
                Else
                    clientdomain = strtest
                    WriteLog(True, "Checking ADSync license for test domain " & clientdomain, False)
                End If

                ADSynclicensestatus = CheckEncodedLicense("ADSync", licensedate, licenselocation, False)
                ' Select Case on strings follows Option Compare Text, so the case of the status
                ' does not matter. Any value other than "licensed" or "expired" counts as no
                ' license.
                Select Case ADSynclicensestatus
                    Case "licensed"
                        bolLicensedADSync = True
                        WriteLog(True, clientdomain & " - AD Sync license " & licenselocation & " - expires " & licensedate.ToLongDateString, False)
                    Case "expired"
                        bolLicensedADSync = False
                        WriteLog(True, clientdomain & " - AD Sync License expired on " & licensedate.ToLongDateString, False)
                    Case Else
                        bolLicensedADSync = False
                        WriteLog(True, clientdomain & " - No AD Sync license found", False)
                End Select

                ' purely for testing
                If strtest <> "" Then
                    bolLicensedADSync = False
                End If
                If bolLicensedADSync = False Then
                    WriteLog(True, "********************************************************************************************************************************************************************", False)
                    WriteLog(True, "******** Warning: This version of ADSync is unlicensed for domain " & clientdomain & ". Scheduling of jobs will not work and only 1 job/1 database will be processed", False)
                    WriteLog(True, "********************************************************************************************************************************************************************", False)
                End If
                ' Set before SyncProcess, so the next tick is timed from this point. If the run
                ' takes longer than the interval, that tick finds bolProcessing set and is
                ' skipped.
                t.Interval = intInterval

                SyncProcess()
                If Not bolLicensedADSync Then
                    WriteLog(True, "********************************************************************************************************************************************************************", False)
                    WriteLog(True, "******** Warning: This version of ADSync is unlicensed for domain " & clientdomain & ". Scheduling of jobs will not work and only 1 job/1 database will be processed", False)
                    WriteLog(True, "********************************************************************************************************************************************************************", False)
                    ' Without a license only this one run happens. The timer is enabled only in
                    ' StartProcessing, so it stays off until the service is restarted.
                    t.Enabled = False
                    bolProcessing = False
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in TimerFired: Line number " & output & " : " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Logs on with the Server, LoginUser and Password registry values, builds customerendpoint,
    ''' then calls ProcessJob for each enabled job subkey of APPREG in the order GetSubKeyNames
    ''' returns them. bolProcessing covers the whole run and is cleared on both the success path and
    ''' the error path.
    ''' </summary>
    Private Sub SyncProcess()
        Dim k As RegistryKey
        Dim arrSubKeys() As String
        Dim intIndex As Integer
        Dim strID As String = ""
        Dim strServer As String
        Dim strUser As String
        Dim strPassword As String
        Dim strApiEndpoint As String
        Dim result As Object
        Dim strEncodedPassword As String

        If Not bolProcessing Then
            bolProcessing = True
            Try

                strServer = Registry.GetValue(REGLOC & "\" & APPREG, "Server", "")
                strUser = Registry.GetValue(REGLOC & "\" & APPREG, "LoginUser", "")
                strEncodedPassword = Registry.GetValue(REGLOC & "\" & APPREG, "Password", "")
                ' base64Decode throws on a value that is not valid base64. The Catch below then
                ' logs the error and the run ends without logging on.
                strPassword = base64Decode(strEncodedPassword)

                ' LoginOAuth returns "" on any failure. The run then ends with no further log line
                ' apart from LoginOAuth's own error line.
                x_auth_token = LoginOAuth(strServer, strUser, strPassword)
                If x_auth_token <> "" Then
                    'get customer endpoint
                    strApiEndpoint = strServer & "/api"
                    ' An absolute URL, so RestCall does not prefix customerendpoint, which is not
                    ' known yet. The customer_id is read from data.user in the reply; if that path
                    ' is missing, the lookup throws and the Catch ends the run.
                    result = RestCall(strApiEndpoint, "Get")
                    'set customerendpoint value
                    If result IsNot Nothing Then
                        customerendpoint = strServer & "/work/api/v2/customers/" & result("data")("user")("customer_id")

                        WriteLog(True, "Connected to server " & strServer & " as user " & strUser, False)
                        WriteLog(True, "Check for disabled users in AD: " + Registry.GetValue(REGLOC & "\" & APPREG, "CheckForDisabledADUsers", "Y"), False)
                        WriteLog(True, "Clear email address for disabled users: " + Registry.GetValue(REGLOC & "\" & APPREG, "ClearEmailAddressForDisabledUsers", "N"), False)

                        ' Each subkey name is a job ID whose values hold that job's settings.
                        ' Enabled must be "Y" in any case, because of ToUpper, for the job to run.
                        k = Registry.LocalMachine.OpenSubKey(APPREG, False)
                        arrSubKeys = k.GetSubKeyNames()
                        For intIndex = 0 To UBound(arrSubKeys)
                            ' Without a license only index 0 is examined, so the first subkey
                            ' decides everything. If that job is not enabled, no job runs at all.
                            If Not bolLicensedADSync And intIndex > 0 Then
                                bolProcessing = False
                                t.Enabled = False
                                Exit For
                            Else
                                strID = arrSubKeys(intIndex).ToString

                                If CType(Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "Enabled", "N"), String).ToUpper = "Y" Then
                                    ProcessJob(strID)
                                End If
                            End If
                        Next
                        k.Close()
                    Else
                        ' This message follows a failed /api lookup, because RestCall returns
                        ' Nothing on error. An empty token never reaches this line.
                        WriteLog(True, "Error: No auth token received from logon attempt", False)
                    End If
                End If

                ' release sync flag
                bolProcessing = False
            Catch ex As Exception
                bolProcessing = False
                Dim st As New StackTrace(ex, True)
                Dim output As String = st.ToString()
                output = output.Substring(output.IndexOf(":line ") + 6)
                output = output.Replace(vbCrLf, "")
                WriteLog(True, "ERROR: in SyncProcess: Line number " & output & " : " & ex.Message, False)
            End Try
        End If
        WriteLog(True, "--------------------------------------------------------------------------", False)
        WriteLog(True, "Finished all jobs", False)
        WriteLog(True, "==========================================================================", False)


    End Sub

    ''' <summary>
    ''' Lists the library's users that may log on and looks each one up in AD by sAMAccountName,
    ''' using a filter that matches only disabled accounts. For each hit it PATCHes allow_logon to
    ''' false, and also clears the email when the job's ClearEmailAddressForDisabledUsers is "Y".
    ''' Because it starts from library users rather than group members, it also catches accounts
    ''' that have left the synced groups.
    ''' </summary>
    Private Sub CheckForDisabledADUsers(ByVal ldappath As String, ByVal imandb As String, ByVal strID As String)
        Dim endpoint As String
        Dim jsonlist As Object
        Dim jsonuser As Object
        Dim UserAccountControl As Integer
        Try
            ' --------------------------------------------------------------------
            ' Get the list of users from this library with allow logon set to true
            ' Find out if they are disabled in AD. If so then set allow logon to false in the library
            ' --------------------------------------------------------------------

            WriteLog(True, "Checking for disabled users in Active Directory " + ldappath, False)
            WriteLog(True, "Checking for disabled users in database " + imandb, False)

            ' A single request with limit=9999; no further pages are requested.
            endpoint = "/libraries/" + imandb + "/users?nos=nt_ads&total=true&limit=9999&allow_logon=true"
            'get the users
            jsonlist = RestCall(endpoint, "GET")
            If jsonlist IsNot Nothing Then
                If jsonlist.containsKey("data") Then

                    jsonlist = jsonlist("data")
                    For Each jsonuser In jsonlist
                        ' An error for one user is swallowed so that the loop continues with the
                        ' next user.
                        Try
                            Debug.Print(jsonuser("database") + " - " + jsonuser("id") + " - " + jsonuser("user_domain"))

                            ' now open the ad
                            Dim DirEntry As DirectoryEntry = New DirectoryEntry(ldappath)
                            Dim Src As DirectorySearcher = New DirectorySearcher(DirEntry)
                            Src.SearchScope = SearchScope.Subtree
                            ' The id is escaped so that *, ( or ) in it cannot widen the search.
                            ' 1.2.840.113556.1.4.803 is AD's bitwise-AND matching rule, so :=2
                            ' matches accounts whose disable bit is set.
                            Src.Filter = "(&(objectClass=user)(samaccountname=" + EscapeLdapFilterValue(CStr(jsonuser("id"))) + ")(userAccountControl:1.2.840.113556.1.4.803:=2))"

                            Src.PropertiesToLoad.Add("distinguishedname")
                            Src.PropertiesToLoad.Add("userAccountControl")
                            Dim sr As SearchResultCollection = Src.FindAll

                            If sr.Count > 0 Then
                                ' The disable bit is tested again on the returned
                                ' userAccountControl before anything in the library changes.
                                UserAccountControl = sr.Item(0).Properties("useraccountcontrol").Item(0)
                                If Convert.ToBoolean(UserAccountControl And UF_ACCOUNTDISABLE) Then
                                    ' disabled account
                                    Debug.Print("disabled")
                                    ' Update imanage account to disable
                                    Dim userObj As New Dictionary(Of String, Object)()
                                    userObj.Add("database", jsonuser("database"))
                                    userObj.Add("id", jsonuser("id"))
                                    userObj.Add("allow_logon", False)
                                    'if we are clearing email addresses for disabled users, then do it here
                                    If Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "ClearEmailAddressForDisabledUsers", "N").ToString.ToUpper = "Y" Then
                                        userObj.Add("email", "")
                                    End If
                                    endpoint = "/libraries/" + jsonuser("database") + "/users/" + jsonuser("id")
                                    RestCall(endpoint, "PATCH", JsonConvert.SerializeObject(userObj))
                                    WriteLog(True, "(" + jsonuser("database") + ") User " + jsonuser("id") + " disabled", False)
                                Else
                                    ' enabled account - do nowt
                                End If
                            Else
                                ' no disabled account found
                            End If
                            sr.Dispose()
                            Src.Dispose()
                            DirEntry.Dispose()
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in CheckForDisabledADUsers: Line number " & output & " : " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each LDAP filter special character with a backslash and its two hex digits, working
    ''' one character at a time so that existing backslashes are escaped only once. For example,
    ''' "a*b(1)" becomes "a\2ab\281\29". Nothing gives "".
    ''' </summary>
    Private Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New StringBuilder
        For Each ch As Char In value
            Select Case ch
                Case "\"c : sb.Append("\5c")
                Case "*"c : sb.Append("\2a")
                Case "("c : sb.Append("\28")
                Case ")"c : sb.Append("\29")
                Case ChrW(0) : sb.Append("\00")
                Case Else : sb.Append(ch)
            End Select
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads one job's settings from its registry subkey, then runs user sync followed by group
    ''' sync. User sync needs DefaultDatabase to exist on the server; group sync runs even when it
    ''' does not. An empty auth token skips both, but start and finish are still logged.
    ''' </summary>
    Private Sub ProcessJob(ByVal strID As String)
        Dim strADServer As String = ""
        Dim strPort As String = ""
        Dim strDatabases As String = ""
        Dim strUsers As String = ""
        Dim strGroups As String = ""
        Dim strDefaultDB As String = ""
        Dim strDocServer As String = ""
        Dim strExternalUser As String = ""
        Dim strNewPassword As String = ""
        Dim strNewUserPassword As String = ""
        Dim strRemoval As String = ""
        Dim bolDefaultDBExists As Boolean

        Try
            WriteLog(True, "--------------------------------------------------------------------------", False)
            WriteLog(True, "Processing Job " & strID, False)
            'sync job
            If x_auth_token <> "" Then
                strADServer = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "ADServer", "")
                WriteLog(True, "AD Server=" & strADServer, False)
                strPort = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "Port", "")
                WriteLog(True, "Port=" & strPort, False)
                ' Database may list several libraries separated by commas. SyncIManageGroup and
                ' APISyncUsers split this value themselves.
                strDatabases = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "Database", "")
                WriteLog(True, "Databases=" & strDatabases, False)
                'get default database
                strDefaultDB = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "DefaultDatabase", "")
                WriteLog(True, "Default Database=" & strDefaultDB, False)
                strDocServer = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "DocFileServer", "DEFSERVER")
                WriteLog(True, "Default File Server=" & strDocServer, False)
                strGroups = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "Groups", "")
                WriteLog(True, "Groups=" & strGroups, False)
                strUsers = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "Users", "")
                WriteLog(True, "Users=" & strUsers, False)
                strNewUserPassword = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "NewUserPassword", "")
                ' NewUserPassword is stored as base64 (possibly machine-protected) and is used
                ' only when APISyncUsers creates a new library user.
                strNewPassword = base64Decode(strNewUserPassword)
                strExternalUser = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "ExternalUsers", "N")
                WriteLog(True, "External Users=" & strExternalUser, False)
                ' Logged here only. SyncMembers reads RemoveWrongMembers again for itself.
                strRemoval = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "RemoveWrongMembers", "Y")
                WriteLog(True, "Remove wrong users from internal/external groups=" & strRemoval, False)


                ' sync users
                bolDefaultDBExists = DefaultDatabaseExists(strDefaultDB)
                If bolDefaultDBExists = True Then
                    SyncUsers(strADServer, strPort, strUsers, strDatabases, strDefaultDB, strNewPassword, strDocServer, strExternalUser, strID)
                Else
                    WriteLog(True, "Default Database " & strDefaultDB & " does not exist. Unable to synchronise users for job id : " & strID, False)
                End If

                ' sync groups
                SyncADSGroups(strDatabases, strADServer, strPort, strGroups, strExternalUser, strID)
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in ProcessJob: Line number " & output & " : " & ex.Message, False)
        End Try

        WriteLog(True, "Finished Job " & strID, False)
    End Sub

    ''' <summary>
    ''' Sends one JSON request and returns the reply parsed by JavaScriptSerializer. JSON objects
    ''' become Dictionary(Of String, Object) and arrays become Object(), which is why callers use
    ''' containsKey and CType(..., Object()). Any failure, including a non-success status that makes
    ''' GetResponse throw, is logged and returns Nothing.
    ''' </summary>
    Public Function RestCall(ByVal endpoint As String, ByVal method As String, Optional ByVal jsonstring As String = "") As Object
        Try
            ServicePointManager.Expect100Continue = True
            ' These are process-wide ServicePointManager settings, so every request the service
            ' makes also uses TLS 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' When a customer is logged in, the endpoint url
            ' contains the customer domain. When logged out
            ' the endpoint has been initialised with API url
            Dim request As HttpWebRequest
            ' Endpoints starting with "http" are used as they are. Others are relative paths
            ' appended to customerendpoint, so "/libraries" becomes customerendpoint &
            ' "/libraries".
            If endpoint.StartsWith("http") Then
                request = WebRequest.CreateHttp(endpoint)
            Else
                request = WebRequest.CreateHttp(customerendpoint & endpoint)
            End If

            request.Method = method
            request.Accept = "*/*"
            request.Headers("X-Auth-Token") = x_auth_token
            request.ContentType = "application/json"

            ' A body is sent only when jsonstring is not empty. ContentLength is the UTF-8 byte
            ' count, which differs from the string length for non-ASCII text.
            If jsonstring <> "" Then
                Dim postBuffer As Byte() = Text.Encoding.UTF8.GetBytes(jsonstring)
                request.ContentLength = postBuffer.Length
                Dim postStream As IO.Stream = request.GetRequestStream()
                postStream.Write(postBuffer, 0, postBuffer.Length)
                postStream.Close()
            End If

            Dim response As HttpWebResponse = request.GetResponse
            Dim sr = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            ' jsonstring is reused to hold the reply text, since the request body has already been
            ' sent.
            jsonstring = sr.ReadToEnd
            response.Close()
            Return New JavaScriptSerializer().DeserializeObject(jsonstring)
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in RestCall: Line number " & output & " : " & ex.Message, False)
            WriteLog(True, "Endpoint: " & customerendpoint & endpoint, False)
        End Try
    End Function

    ''' <summary>
    ''' Posts an OAuth2 password grant with scope admin to serverurl/auth/oauth2/token. It returns
    ''' access_token from the JSON reply, or "" when anything fails.
    ''' </summary>
    Private Function LoginOAuth(ByVal serverurl As String, ByVal user As String, ByVal password As String) As String
        Dim endpoint As String
        Dim Json As Object
        Dim Request As HttpWebRequest
        Dim Response As HttpWebResponse
        Dim strToken As String = ""

        Try
            endpoint = serverurl & "/auth/oauth2/token"

            Request = CType(System.Net.WebRequest.Create(endpoint), HttpWebRequest)

            Dim postData As New StringBuilder
            postData.Append("username=" + WebUtility.UrlEncode(user))
            postData.Append("&password=" + WebUtility.UrlEncode(password))
            postData.Append("&grant_type=password")
            postData.Append("&client_id=" + client_id)
            postData.Append("&client_secret=" + client_secret)
            postData.Append("&scope=admin")
            ' UrlEncode leaves only ASCII characters in the user and password fields, so ASCII
            ' encoding loses nothing from them.
            Dim byteData As Byte() = Encoding.ASCII.GetBytes(postData.ToString)

            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            Request.ContentLength = byteData.Length

            Using postStream As Stream = Request.GetRequestStream
                postStream.Write(byteData, 0, byteData.Length)
            End Using
            Response = CType(Request.GetResponse, HttpWebResponse)

            Dim sr = New StreamReader(Response.GetResponseStream())
            Dim strJson As String
            strJson = sr.ReadToEnd
            Response.Close()

            Json = New JavaScriptSerializer().Deserialize(Of Object)(strJson)
            strToken = Json("access_token")
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in LoginOAuth: Line number " & output & " : " & ex.Message, False)
        End Try
        Return strToken
    End Function

    Public Sub IMLogout()
        Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' strGroupText is an ADSI path to an AD group. Each direct member that is itself a group is
    ''' created or updated in the libraries through SyncIManageGroup; direct members that are users
    ''' are skipped here. A failure part-way stops the remaining groups of this job.
    ''' </summary>
    Public Sub SyncADSGroups(ByVal dbstring As String, ByVal strADServer As String, ByVal strPort As String, ByVal strGroupText As String, _
                                   ByVal strExternal As String, ByRef strID As String)

        Dim objADGroupEntry As DirectoryEntry
        Dim m As Object
        Dim grpMember As DirectoryEntry
        Dim grpName As String = ""
        Dim grpDescription As String = ""

        ' for each group in the ad org unit, check for users in the database
        Try
            If strGroupText <> "" Then
                objADGroupEntry = New DirectoryEntry(strGroupText)
                If Not (objADGroupEntry Is Nothing) Then
                    WriteLog(True, "Group found for Group sync : " & objADGroupEntry.Path, False)
                    ' "members" is invoked through ADSI and yields COM objects, which New
                    ' DirectoryEntry wraps so their properties can be read.
                    For Each m In objADGroupEntry.Invoke("members", Nothing)
                        grpMember = New DirectoryEntry(m)
                        ' Compared under Option Compare Text, so a class name in any case matches
                        ' "group".
                        If grpMember.SchemaClassName = "group" Then
                            'write new group, not database based
                            If Not (grpMember.Properties("samaccountname") Is Nothing) Then
                                grpName = CStr(grpMember.Properties("samaccountname").Value)
                                If Not (grpMember.Properties("description") Is Nothing) Then
                                    grpDescription = CStr(grpMember.Properties("description").Value)
                                End If
                                SyncIManageGroup(dbstring, grpName, grpDescription, grpMember, strExternal, strID)
                            End If
                        End If
                    Next
                    If bolProcessing = False Then
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in SyncADSGroups: Line number " & output & " : " & ex.Message, False)
            WriteLog(True, "Error locating " & strGroupText, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each library in the comma-separated dbstring, looks the group up by id. It updates the
    ''' group with PUT when an exact case-insensitive id match exists, or creates it with POST
    ''' otherwise, then reloads it and syncs its members. The AD sAMAccountName becomes the group id
    ''' with apostrophes removed, so "a'b" becomes "ab".
    ''' </summary>
    Public Sub SyncIManageGroup(ByVal dbstring As String, ByVal grpName As String, ByVal grpDescription As String, ByVal adobject As DirectoryEntry, _
                                ByVal strExternal As String, ByVal strID As String)
        'Id of the group must be the same in each library
        Dim strEndpoint As String
        Dim imobjects As Object = Nothing
        Dim imobject As Object = Nothing
        Dim preventnos As String = "N"
        Dim arrdbstring As String()
        Dim strDatabase As String
        Dim i As Integer = 0

        Try
            grpName = Replace(grpName, "'", "", , , vbTextCompare)
            If grpDescription = "" Then
                grpDescription = grpName
            End If
            'Group ID same as name (unique)
            'maybe dbstring is databases separated by a character
            arrdbstring = dbstring.Split(",")
            ' The split is on "," only, so spaces are kept: "DB1, DB2" gives " DB2" as the second
            ' library name.
            For Each strDatabase In arrdbstring
                i = i + 1
                'limit to 1 database if not licensed
                If Not bolLicensedADSync And i > 1 Then
                    Exit For
                End If

                strEndpoint = "/libraries/" & strDatabase & "/groups?alias=" & grpName
                imobjects = RestCall(strEndpoint, "GET")
                If imobjects IsNot Nothing Then
                    If imobjects.containsKey("data") Then
                        ' The alias query can return other groups as well, so the exact id is
                        ' checked next. Array.Exists needs the data as Object(), which is what
                        ' JavaScriptSerializer produces for a JSON array.
                        imobjects = imobjects("data")
                        'or check for members in list of groups
                        If Array.Exists(CType(imobjects, Object()), Function(o) o("id").ToString.ToUpper = grpName.ToUpper) Then
                            For Each imobject In imobjects
                                ' Need to check the case of the group name in DMS - should be all upper case
                                If imobject("id").ToString.ToUpper = grpName.ToUpper Then
                                    ' group already exists, update it
                                    WriteLog(True, "(" + strDatabase + ") Updating Group : " + grpName + " (" + grpDescription + ")", False)

                                    'update group
                                    Dim userObj As New Dictionary(Of String, Object)()
                                    userObj.Add("database", strDatabase)
                                    userObj.Add("full_name", grpDescription)
                                    ' group_number and enabled are copied from the existing record
                                    ' so the PUT does not change them. full_name and is_external
                                    ' always follow AD and the job settings.
                                    userObj.Add("group_number", imobject("group_number"))
                                    userObj.Add("enabled", imobject("enabled"))
                                    userObj.Add("id", grpName)

                                    If strExternal.ToUpper = "Y" Then
                                        userObj.Add("is_external", True)
                                    Else
                                        userObj.Add("is_external", False)
                                    End If
                                    ' Only the value "N", in any case, resets group_nos to 6. Any
                                    ' other value keeps the library's current group_nos.
                                    preventnos = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "PreventNOSOverwriting", "N")
                                    If preventnos.ToUpper = "N" Then
                                        userObj.Add("group_nos", 6)
                                    Else
                                        userObj.Add("group_nos", imobject("group_nos"))
                                    End If

                                    strEndpoint = "/libraries/" & strDatabase & "/groups/" & grpName
                                    RestCall(strEndpoint, "PUT", JsonConvert.SerializeObject(userObj))
                                    Exit For
                                End If
                            Next
                        Else
                            'add group
                            WriteLog(True, "(" + strDatabase + ") Adding Group: " + grpName, False)
                            Dim userObj As New Dictionary(Of String, Object)()
                            userObj.Add("database", strDatabase)
                            userObj.Add("full_name", grpDescription)
                            userObj.Add("id", grpName)
                            userObj.Add("group_nos", 6)
                            userObj.Add("enabled", True)
                            If strExternal.ToUpper = "Y" Then
                                userObj.Add("is_external", True)
                            Else
                                userObj.Add("is_external", False)
                            End If

                            strEndpoint = "/libraries/" & strDatabase & "/groups"
                            imobject = RestCall(strEndpoint, "POST", JsonConvert.SerializeObject(userObj))
                        End If
                        ' Sync the group members 
                        If imobject IsNot Nothing Then
                            ' look up the group again to sync its members
                            strEndpoint = "/libraries/" & strDatabase & "/groups?alias=" & grpName
                            ' imobject is the matched record after an update, or the POST reply
                            ' after a create, so members are skipped only when the create failed.
                            ' The group is read again so that SyncMembers gets the stored id and
                            ' is_external.
                            imobjects = RestCall(strEndpoint, "GET")
                            If imobjects IsNot Nothing Then
                                If imobjects.containsKey("data") Then
                                    imobjects = imobjects("data")
                                    For Each imobject In imobjects
                                        If imobject("id").ToString.ToUpper = grpName.ToUpper Then
                                            SyncMembers(strDatabase, adobject, imobject, strExternal, strID)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in SyncIManageGroup: Line number " & output & " : " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the library group's members match the AD group's members, expanded through nested
    ''' groups, in two passes. The first pass removes library members that are not in AD, and also
    ''' members whose internal/external kind differs from the group when RemoveWrongMembers is "Y".
    ''' The second pass adds AD users that exist in the library with the same kind as the group. For
    ''' example, AD has A and B and the library group has B and C, all internal: C is removed, A is
    ''' added, B is kept, and the final count is 2.
    ''' </summary>
    Public Sub SyncMembers(ByVal db As String, ByVal objGroupEntry As DirectoryEntry, ByVal imgroup As Object, ByVal strExternal As String, ByVal strID As String)
        Dim objADUsers As ADUserCollection = Nothing
        Dim objADUser As ADUser = Nothing
        Dim strEndpoint As String
        Dim imobjects As Object
        Dim imobject As Object
        Dim bolRemoveMember As Boolean
        Dim bolFoundInADGroup As Boolean
        Dim imuser As Object
        Dim strRemoveWrongMembers As String
        Dim strGroupType As String = ""
        Dim strUserType As String = ""

        Try
            countGroupUsersAddedToDMSGroup = 0
            countGroupUsersRemovedFromDMSGroupNormal = 0
            countGroupUsersRemovedFromDMSGroupIntExt = 0
            countGroupUsersKeptInDMSGroupIntExt = 0
            countGroupUsersNotAddedToDMSGroup = 0
            countGroupDMSGroupMembership = 0
            countGroupADGroupMembership = 0

            ' Option Compare Text makes the later = "Y" checks accept "y" as well.
            strRemoveWrongMembers = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "RemoveWrongMembers", "Y")


            ' A fresh visited-group list, so nested groups are expanded again for each library
            ' group even if another group already reached them.
            colGroups = New Collection()

            'check members in AD group 
            objADUsers = MembersOfADSGroup(objGroupEntry, strID)
            countGroupADGroupMembership = objADUsers.Count

            'check members in DMS group
            strEndpoint = "/libraries/" + db + "/groups/" + imgroup("id") + "/members?limit=9999"
            imobjects = RestCall(strEndpoint, "GET")
            ' If the GET failed, imobjects is Nothing and this call throws. The Catch logs it and
            ' this group's members stay as they are.
            If imobjects.containsKey("data") Then
                imobjects = imobjects("data")
                ' members
                For Each imobject In imobjects
                    ' check to see if in ad group
                    bolRemoveMember = True
                    bolFoundInADGroup = False
                    For Each objADUser In objADUsers
                        ' Matching ignores case. An AD user found here is kept unless the
                        ' internal/external rule below says to remove it.
                        If UCase(objADUser.Name) = imobject("id").ToUpper Then
                            bolFoundInADGroup = True
                            bolRemoveMember = False

                            ' imobject("is_external")=false then user is internal
                            If imgroup("is_external") Then
                                ' group is external
                                ' we only change the membership of the group if the user is an external user
                                ' if the user is internal then generate a warning in the log and do not change the group membership
                                ' if the user is external then leave the user as a member
                                If imobject("is_external") Then
                                    ' keep member in group
                                    bolRemoveMember = False
                                Else
                                    If strRemoveWrongMembers = "Y" Then
                                        bolRemoveMember = True
                                        WriteLog(True, "(" + db + ":" + imgroup("id") + " from AD Group " + objADUser.SourceGroup + ") Removing internal user " + imobject("id") + " found in external group " + imgroup("id"), False)
                                        countGroupUsersRemovedFromDMSGroupIntExt += 1
                                    Else
                                        countGroupUsersKeptInDMSGroupIntExt += 1
                                        bolRemoveMember = False
                                    End If
                                End If
                            Else
                                If Not imobject("is_external") Then
                                    'both user and group are internal - do nothing
                                    bolRemoveMember = False
                                Else
                                    If strRemoveWrongMembers = "Y" Then
                                        bolRemoveMember = True
                                        WriteLog(True, "(" + db + ":" + imgroup("id") + " from AD Group " + objADUser.SourceGroup + ") Removing external user " + imobject("id") + " found in internal group " + imgroup("id"), False)
                                        countGroupUsersRemovedFromDMSGroupIntExt += 1
                                    Else
                                        bolRemoveMember = False
                                        countGroupUsersKeptInDMSGroupIntExt += 1
                                    End If
                                End If
                            End If
                            Exit For
                        End If
                    Next
                    If bolRemoveMember = True Then
                        ' remove member
                        If bolFoundInADGroup = False Then
                            countGroupUsersRemovedFromDMSGroupNormal += 1
                            WriteLog(True, "(" + db + ":" + imgroup("id") + ") No longer in AD group, removing user " + imobject("id") + " from group " + imgroup("id"), False)
                        End If

                        Dim outerObj As New Dictionary(Of String, Object)
                        outerObj.Add("database", db)
                        outerObj.Add("data_type", "users")
                        outerObj.Add("action", "delete")
                        outerObj.Add("data", New String() {imobject("id")})
                        ' strEndpoint still holds the members URL used for the listing. A removal
                        ' is a PUT to that URL with action "delete" and the user id in data.
                        RestCall(strEndpoint, "PUT", JsonConvert.SerializeObject(outerObj))
                    End If
                Next
                'add members
                For Each objADUser In objADUsers
                    'check if user exists in library
                    imuser = UserExists(db, objADUser.Name)
                    ' An internal user just removed from an external group fails the is_external
                    ' comparison below, so that user is counted as not added instead of being put
                    ' back.
                    If imuser IsNot Nothing Then
                        'check if user is external or internal and that this is the same as group
                        If imgroup("is_external") = imuser("is_external") Then
                            ' UserInGroup reads the member list again for every user, so this loop
                            ' makes two GET requests per AD user.
                            If Not UserInGroup(db, objADUser.Name, imgroup("id")) Then
                                WriteLog(True, "(" + db + ":" + imgroup("id") + " from AD Group " + objADUser.SourceGroup + ") Adding user " + objADUser.Name + " to group " + imgroup("id"), False)

                                Dim outerObj As New Dictionary(Of String, Object)
                                outerObj.Add("database", db)
                                outerObj.Add("data_type", "users")
                                outerObj.Add("action", "add")
                                outerObj.Add("data", New String() {objADUser.Name})
                                RestCall(strEndpoint, "PUT", JsonConvert.SerializeObject(outerObj))
                                countGroupUsersAddedToDMSGroup += 1
                            End If
                        Else
                            'add fails - user exists but is not in same group (internal/external)
                            countGroupUsersNotAddedToDMSGroup += 1
                            'Add failed - external user cannot be mixed with internal
                            If imgroup("is_external") Then
                                strGroupType = "External"
                            Else
                                strGroupType = "Internal"
                            End If
                            If imuser("is_external") Then
                                strUserType = "External"
                            Else
                                strUserType = "Internal"
                            End If
                            WriteLog(True, "(" + db + ":" + imgroup("id") + " from AD Group " + objADUser.SourceGroup + ") Unable to add user " + objADUser.Name + " (" + strUserType + ") to group " + imgroup("id") + " (" + strGroupType + ")", False)
                        End If
                    Else
                        'user does not exist
                        WriteLog(True, "(" + db + ":" + imgroup("id") + " from AD Group " + objADUser.SourceGroup + ") Unable to add user " + objADUser.Name + " to group " + imgroup("id") + " - User does not exist in database", False)
                        countGroupUsersNotAddedToDMSGroup += 1
                    End If
                Next
                'log members now in the group after sync
                strEndpoint = "/libraries/" + db + "/groups/" + imgroup("id") + "/members?limit=9999&total=true"
                imobjects = RestCall(strEndpoint, "GET")
                If imobjects IsNot Nothing Then
                    ' total_count is present because of total=true. If the reply is Nothing, the
                    ' count stays 0.
                    countGroupDMSGroupMembership = CInt(imobjects("total_count"))
                End If
                WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Users found in AD Group " + countGroupADGroupMembership.ToString, False)
                ' The wording follows the job's ExternalUsers value; the same counters are logged
                ' under either label.
                If strExternal = "Y" Then
                    WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Internal users removed from external group " + countGroupUsersRemovedFromDMSGroupIntExt.ToString, False)
                    WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Internal users kept in external group " + countGroupUsersKeptInDMSGroupIntExt.ToString, False)
                Else
                    WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:External users removed from internal group " + countGroupUsersRemovedFromDMSGroupIntExt.ToString, False)
                    WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:External users kept in internal group " + countGroupUsersKeptInDMSGroupIntExt.ToString, False)
                End If
                WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Users removed from group due to AD change " + countGroupUsersRemovedFromDMSGroupNormal.ToString, False)
                WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Users added to DMS group " + countGroupUsersAddedToDMSGroup.ToString, False)
                WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Users not added to DMS Group " + countGroupUsersNotAddedToDMSGroup.ToString, False)
                WriteLog(True, "(" + db + ":" + imgroup("id") + ") Group Count:Users now in DMS Group " + countGroupDMSGroupMembership.ToString, False)

            End If

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in SyncMembers: Line number " & output & " : " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when groupid's member list contains userid, ignoring case. Any failure,
    ''' including a failed GET, returns False, which makes SyncMembers attempt the add.
    ''' </summary>
    Private Function UserInGroup(ByVal strDatabase As String, ByVal userid As String, ByVal groupid As String) As Boolean
        Dim valid As Boolean = False

        Dim strEndpoint As String
        Dim result As Object
        Dim imobject As Object
        Try
            strEndpoint = "/libraries/" & strDatabase & "/groups/" & groupid & "/members?limit=9999"
            result = RestCall(strEndpoint, "GET")
            If result.containsKey("data") Then
                result = result("data")
                ' members
                For Each imobject In result
                    If imobject("id").ToString.ToUpper = userid.ToUpper Then
                        valid = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in UserInGroup: Line number " & output & " : " & ex.Message, False)
        End Try
        Return valid
    End Function

    ''' <summary>
    ''' Returns the library's user record whose id equals userid ignoring case, as the Dictionary
    ''' from RestCall. It returns Nothing when there is no exact match or the call fails.
    ''' </summary>
    Private Function UserExists(ByVal strDatabase As String, ByVal userid As String) As Object
        Dim strEndpoint As String
        Dim result As Object
        Dim imobject As Object
        Dim imuser As Object = Nothing

        Try
            'not necessarily a whole word
            strEndpoint = "/libraries/" & strDatabase & "/users?alias=" & userid
            result = RestCall(strEndpoint, "GET")
            If result IsNot Nothing Then
                If result.containsKey("data") Then
                    result = result("data")
                    ' members
                    For Each imobject In result
                        If imobject("id").ToString.ToUpper = userid.ToUpper Then
                            imuser = imobject
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in UserExists: Line number " & output & " : " & ex.Message, False)
        End Try
        Return imuser
    End Function


    ''' <summary>
    ''' Returns True when /libraries lists a library whose id equals strDefaultDB, ignoring case. A
    ''' failure or an empty list gives False, and ProcessJob then skips user sync.
    ''' </summary>
    Public Function DefaultDatabaseExists(ByVal strDefaultDB As String) As Boolean
        Dim valid As Boolean = False
        ' contact the API to see if the default database exists
        Dim strEndpoint As String
        Dim result As Object
        Dim imobject As Object
        Try
            strEndpoint = "/libraries"
            result = RestCall(strEndpoint, "GET")
            If result IsNot Nothing Then
                If result.containsKey("data") Then
                    result = result("data")
                    ' libraries
                    For Each imobject In result
                        If imobject("id").toupper = strDefaultDB.ToUpper Then
                            valid = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in DefaultDatabaseExists: Line number " & output & " : " & ex.Message, False)
        End Try
        Return valid
    End Function


    ''' <summary>
    ''' strUsers is an ADSI path to the AD group whose members, expanded through nested groups,
    ''' APISyncUsers pushes to the libraries. countUsersInADGroup is reset first, so an empty or
    ''' failed lookup logs 0. The parameters are ByRef, but none of them is reassigned.
    ''' </summary>
    Public Sub SyncUsers(ByRef strADServer As String, ByRef strPort As String, ByRef strUsers As String, ByRef dbstring As String, _
                         ByRef strDefaultDB As String, ByRef strPassword As String, ByRef strDocServer As String, _
                         ByRef strExternalUser As String, ByRef strID As String)
        Dim objADUsers As ADUserCollection
        Dim objADGroupEntry As DirectoryEntry

        Try
            ' sync users - only in a single database
            ' for each user in the group - not nested groups
            ' default database must exist?
            'get users from AD
            countUsersInADGroup = 0
            If strUsers <> "" Then
                objADGroupEntry = New DirectoryEntry(strUsers)
                If Not (objADGroupEntry Is Nothing) Then
                    WriteLog(True, "Group found for User sync : " & objADGroupEntry.Name, False)
                    'initialise collection of checked groups for recursive group account checking
                    colGroups = New Collection()

                    'check in member in a set of defined groups
                    objADUsers = MembersOfADSGroup(objADGroupEntry, strID)
                    If Not (objADUsers Is Nothing) Then
                        countUsersInADGroup = objADUsers.Count
                        WriteLog(True, "Synchronising users from " & objADGroupEntry.Name & " : " + countUsersInADGroup.ToString + " users", False)
                        APISyncUsers(objADUsers, dbstring, strDefaultDB, strPassword, strDocServer, strExternalUser, strID)
                    End If
                    ' colGroups is cleared here, so any later caller must set it again before
                    ' calling MembersOfADSGroup.
                    colGroups = Nothing
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")

            WriteLog(True, "ERROR: in SyncUsers: Line number " & output & " : " & ex.Message, False)
            WriteLog(True, "Error locating " & strUsers, False)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the distinct users under objGroupEntry, recursing into member groups and passing
    ''' the same users collection down so each level adds to it. Attribute names for each ADUser
    ''' field come from the job's ADMapping subkey, so the library id is whatever attribute Name
    ''' maps to. colGroups must be set up by the caller. The result starts as Nothing, so an error
    ''' returns Nothing.
    ''' </summary>
    Public Function MembersOfADSGroup(ByRef objGroupEntry As DirectoryEntry, ByVal strID As String, Optional ByRef users As ADUserCollection = Nothing) As ADUserCollection
        Dim m As Object
        Dim DirMember As DirectoryEntry
        Dim bolFound As Boolean


        Try
            bolFound = False
            ' get members in child groups
            Dim strCustom1, strCustom2, strCustom3, strEmail, strExtension, strFax, strFullname, strLocation, strName, strPhone As String

            strCustom1 = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Custom1", "")
            strCustom2 = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Custom2", "")
            strCustom3 = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Custom3", "")
            strEmail = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Email", "")
            strExtension = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Extension", "")
            strFax = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Fax", "")
            strFullname = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "FullName", "")
            strLocation = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Location", "")
            strName = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Name", "")
            strPhone = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID & "\ADMapping", "Phone", "")

            MembersOfADSGroup = Nothing
            If users Is Nothing Then
                users = New ADUserCollection()
            End If
            ' Groups are keyed by DirectoryEntry.Name, their relative name such as "CN=Sales". A
            ' group already expanded, or another group with the same name in a different OU,
            ' returns the collection unchanged. For example, if A contains B and B contains A: A
            ' is recorded, B is expanded, and the inner A returns at once.
            For Each m In colGroups
                If objGroupEntry.Name = m Then
                    bolFound = True
                    Exit For
                End If
            Next
            If bolFound = True Then
                MembersOfADSGroup = users
                Exit Function
            End If

            ''checked and can add to collection
            ''could use it to log the process
            colGroups.Add(objGroupEntry.Name)

            'check members, if it is a group then find its members
            For Each m In objGroupEntry.Invoke("members", Nothing)
                DirMember = New DirectoryEntry(m)
                If DirMember.SchemaClassName = "group" Then
                    'return collection of parent groups recursively
                    users = MembersOfADSGroup(DirMember, strID, users)
                Else
                    'check here for the user (not group)
                    bolFound = False
                    For Each adu As ADUser In users
                        ' Duplicates are detected by the mapped Name attribute, ignoring case. A
                        ' user reached through two groups therefore appears once, with SourceGroup
                        ' set to the group where it was found first.
                        If UCase(adu.Name) = UCase(CStr(DirMember.Properties(strName).Value)) Then
                            bolFound = True
                            Exit For
                        End If
                    Next
                    If bolFound = False Then
                        ' User does not exist in collection
                        Dim newUser As New ADUser()
                        'get disabled users
                        Try
                            ' When userAccountControl cannot be read, Login keeps whatever value a
                            ' new ADUser has.
                            Dim UserAccountControl As Integer = CType(DirMember.Properties("UserAccountControl").Value, Integer)
                            If Convert.ToBoolean(UserAccountControl And UF_ACCOUNTDISABLE) Then
                                newUser.Login = "N"
                            Else
                                newUser.Login = "Y"
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            ' Each attribute is read in its own Try, so an unmapped or unreadable
                            ' attribute leaves only that one field unset. And evaluates both sides
                            ' of the condition, so the property lookup runs even when the mapping
                            ' is "".
                            If strName <> "" And DirMember.Properties(strName) IsNot Nothing Then
                                newUser.Name = CStr(DirMember.Properties(strName).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strFullname <> "" And DirMember.Properties(strFullname) IsNot Nothing Then
                                newUser.Fullname = CStr(DirMember.Properties(strFullname).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strCustom1 <> "" And DirMember.Properties(strCustom1) IsNot Nothing Then
                                newUser.Custom1 = CStr(DirMember.Properties(strCustom1).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strCustom2 <> "" And DirMember.Properties(strCustom2) IsNot Nothing Then
                                newUser.Custom2 = CStr(DirMember.Properties(strCustom2).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strCustom3 <> "" And DirMember.Properties(strCustom3) IsNot Nothing Then
                                newUser.Custom3 = CStr(DirMember.Properties(strCustom3).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strEmail <> "" And DirMember.Properties(strEmail) IsNot Nothing Then
                                newUser.Email = CStr(DirMember.Properties(strEmail).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strExtension <> "" And DirMember.Properties(strExtension) IsNot Nothing Then
                                newUser.Extension = CStr(DirMember.Properties(strExtension).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strFax <> "" And DirMember.Properties(strFax) IsNot Nothing Then
                                newUser.Fax = CStr(DirMember.Properties(strFax).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strLocation <> "" And DirMember.Properties(strLocation) IsNot Nothing Then
                                newUser.Location = CStr(DirMember.Properties(strLocation).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If strPhone <> "" And DirMember.Properties(strPhone) IsNot Nothing Then
                                newUser.Phone = CStr(DirMember.Properties(strPhone).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        ' get the OU
                        Try
                            ' Removes the leading "CN=displayName," from the DN, ignoring case.
                            ' "CN=X,OU=Staff,DC=example,DC=com" with displayName X becomes
                            ' "OU=Staff,DC=example,DC=com". When the CN differs from displayName,
                            ' nothing is removed and the full DN is kept.
                            newUser.Container = Replace(CStr(DirMember.Properties("distinguishedName").Value), "CN=" + DirMember.Properties("displayName").Value + ",", "", , , vbTextCompare)
                        Catch ex As Exception

                        End Try
                        ' Records the group that directly contains the user, which may be a nested
                        ' group. This value appears in later log lines.
                        newUser.SourceGroup = objGroupEntry.Path
                        users.Add(newUser)
                    End If
                End If
            Next
            MembersOfADSGroup = users
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in MembersOfADSGroup: Line number " & output & " : " & ex.Message, False)
        End Try
    End Function

    ''' <summary>
    ''' For each library in dbstring, updates (PATCH) or creates (POST) one library user per ADUser
    ''' and logs the counts. It then runs CheckForDisabledADUsers against that library when the job
    ''' enables it. Users with an empty Name are skipped without a log line; names containing spaces
    ''' are rejected and counted as not added.
    ''' </summary>
    Public Sub APISyncUsers(ByRef users As ADUserCollection, ByRef dbstring As String, ByRef strDefaultDB As String, ByRef strPassword As String, _
                            ByRef strDocServer As String, ByRef strExternalUser As String, ByVal strID As String)
        Dim user As ADUser
        Dim strEndpoint As String
        Dim imobjects As Object
        Dim imobject As Object
        Dim preventnos As String = "N"
        Dim arrdbstring As String()
        Dim strDatabase As String
        Dim i As Integer = 0

        arrdbstring = dbstring.Split(",")
        For Each strDatabase In arrdbstring
            countUsersAdded = 0
            countUsersNotAdded = 0
            countUsersUpdated = 0
            i = i + 1
            'limit to 1 database if not licensed
            If Not bolLicensedADSync And i > 1 Then
                ' Exit Sub, not Exit For, so without a license the second library also gets no
                ' disabled-user check.
                Exit Sub
            End If
            For Each user In users
                Try
                    If user.Name <> "" Then
                        'include check to see if user already exists in database
                        'if so update, otherwise add

                        ' user.name cannot contain spaces - Id is set to name
                        If user.Name.Contains(" ") Then
                            'output error to log
                            WriteLog(True, "(" & strDatabase & " from AD Group " & user.SourceGroup & ") Unable to process user " & user.Name & ", user ID must not contain spaces", False)
                            countUsersNotAdded += 1
                        Else
                            strEndpoint = "/libraries/" & strDatabase & "/users?alias=" & user.Name
                            ' If this GET fails, RestCall returns Nothing and the user is neither
                            ' updated nor added, and is not counted.
                            imobjects = RestCall(strEndpoint, "GET")
                            'or check for members in list of users
                            If imobjects IsNot Nothing Then
                                If imobjects.containsKey("data") Then
                                    imobjects = imobjects("data")
                                    ' The alias search can match other ids, so only an exact
                                    ' case-insensitive id match counts as an existing user.
                                    If Array.Exists(CType(imobjects, Object()), Function(o) o("id").ToString.ToUpper = user.Name.ToUpper) Then
                                        For Each imobject In imobjects
                                            If imobject("id").ToString.ToUpper = user.Name.ToUpper Then
                                                ' user exists - update the user
                                                Dim userObj As New Dictionary(Of String, Object)()

                                                ' for some reason to setp includes the NOS account role (DEFAULT)
                                                ' this wipes the roles when updating a user with multiple roles.
                                                ' do not sync the roles from AD
                                                If user.Fullname <> "" Then
                                                    ' Only non-empty AD values are sent, so a blank AD
                                                    ' attribute leaves the library's current value
                                                    ' unchanged.
                                                    userObj.Add("full_name", user.Fullname)
                                                End If
                                                userObj.Add("database", strDatabase)
                                                userObj.Add("id", user.Name)

                                                If user.Location <> "" Then
                                                    userObj.Add("location", user.Location)
                                                End If

                                                If user.Phone <> "" Then
                                                    userObj.Add("phone", user.Phone)
                                                End If

                                                If user.Fax <> "" Then
                                                    userObj.Add("fax", user.Fax)
                                                End If

                                                If user.Custom1 <> "" Then
                                                    userObj.Add("custom1", user.Custom1)
                                                End If

                                                If user.Custom2 <> "" Then
                                                    userObj.Add("custom2", user.Custom2)
                                                End If

                                                If user.Custom3 <> "" Then
                                                    userObj.Add("custom3", user.Custom3)
                                                End If

                                                If user.Extension <> "" Then
                                                    userObj.Add("extension", user.Extension)
                                                End If

                                                ' An enabled user gets the AD email. A disabled user
                                                ' gets allow_logon False, and the email is cleared
                                                ' only when the job's
                                                ' ClearEmailAddressForDisabledUsers is "Y";
                                                ' otherwise the AD email is kept.
                                                If user.Login.ToUpper = "Y" Then
                                                    'do not bling iM account - with AD account
                                                    userObj.Add("allow_logon", True)
                                                    WriteLog(True, "(" & strDatabase & " from AD Group " & user.SourceGroup & ") Updating User - Logon enabled: " + user.Name, False)
                                                    If user.Email <> "" Then
                                                        userObj.Add("email", user.Email)
                                                    End If
                                                Else
                                                    userObj.Add("allow_logon", False)
                                                    WriteLog(True, "(" & strDatabase & " from AD Group " & user.SourceGroup & ") Updating User - Logon disabled: " + user.Name, False)
                                                    ' so disabled users can not send emails
                                                    If Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "ClearEmailAddressForDisabledUsers", "N").ToString.ToUpper = "Y" Then
                                                        userObj.Add("email", "")
                                                    Else
                                                        If user.Email <> "" Then
                                                            userObj.Add("email", user.Email)
                                                        End If
                                                    End If
                                                End If

                                                If strDocServer <> "" Then
                                                    userObj.Add("doc_server", strDocServer)
                                                End If

                                                If strExternalUser.ToUpper = "Y" Then
                                                    userObj.Add("is_external", True)
                                                Else
                                                    userObj.Add("is_external", False)
                                                End If
                                                ' user_nos is reset to 6 only while
                                                ' PreventNOSOverwriting is "N". With any other value
                                                ' the key is left out of the PATCH.
                                                preventnos = Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "PreventNOSOverwriting", "N")
                                                If preventnos.ToUpper = "N" Then
                                                    userObj.Add("user_nos", 6)
                                                End If
                                                strEndpoint = "/libraries/" & strDatabase & "/users/" & user.Name
                                                imobject = RestCall(strEndpoint, "PATCH", JsonConvert.SerializeObject(userObj))
                                                'exists here
                                                countUsersUpdated += 1
                                            End If
                                        Next
                                    Else
                                        'does not exist here, add it
                                        Dim userObj As New Dictionary(Of String, Object)()
                                        ' A new user gets NewUserPassword, the job's default
                                        ' library as preferred library, the container DN as
                                        ' user_domain, and role alias DEFAULT. user_nos 6 is sent
                                        ' here whatever PreventNOSOverwriting says.
                                        userObj.Add("id", user.Name)
                                        userObj.Add("user_id_ex", user.Name)
                                        userObj.Add("database", strDatabase)
                                        userObj.Add("user_password", strPassword)
                                        userObj.Add("force_password_change", False)
                                        userObj.Add("preferred_library", strDefaultDB)
                                        userObj.Add("pwd_never_expire", True)
                                        userObj.Add("password_never_expire", True)
                                        userObj.Add("user_nos", 6)
                                        'domain name is now the container name
                                        userObj.Add("user_domain", user.Container)

                                        userObj.Add("role_alias", "DEFAULT")
                                        If user.Fullname <> "" Then
                                            userObj.Add("full_name", user.Fullname)
                                        End If

                                        If user.Location <> "" Then
                                            userObj.Add("location", user.Location)
                                        End If

                                        If user.Phone <> "" Then
                                            userObj.Add("phone", user.Phone)
                                        End If

                                        If user.Fax <> "" Then
                                            userObj.Add("fax", user.Fax)
                                        End If

                                        If user.Custom1 <> "" Then
                                            userObj.Add("custom1", user.Custom1)
                                        End If

                                        If user.Custom2 <> "" Then
                                            userObj.Add("custom2", user.Custom2)
                                        End If

                                        If user.Custom3 <> "" Then
                                            userObj.Add("custom3", user.Custom3)
                                        End If

                                        If user.Extension <> "" Then
                                            userObj.Add("extension", user.Extension)
                                        End If

                                        If user.Login.ToUpper = "Y" Then
                                            'do not bling iM account - with AD account
                                            userObj.Add("allow_logon", True)
                                            WriteLog(True, "(" & strDatabase & " from AD Group " & user.SourceGroup & ") Adding User - Logon enabled: " + user.Name, False)
                                            If user.Email <> "" Then
                                                userObj.Add("email", user.Email)
                                            End If
                                        Else
                                            userObj.Add("allow_logon", False)
                                            WriteLog(True, "(" & strDatabase & " from AD Group " & user.SourceGroup & ") Adding User - Logon disabled: " + user.Name, False)
                                            ' so disabled users can not send emails
                                            If Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "ClearEmailAddressForDisabledUsers", "N").ToString.ToUpper = "Y" Then
                                                userObj.Add("email", "")
                                            Else
                                                If user.Email <> "" Then
                                                    userObj.Add("email", user.Email)
                                                End If
                                            End If
                                        End If

                                        If strDocServer <> "" Then
                                            userObj.Add("doc_server", strDocServer)
                                        End If

                                        If strExternalUser.ToUpper = "Y" Then
                                            userObj.Add("is_external", True)
                                        Else
                                            userObj.Add("is_external", False)
                                        End If

                                        strEndpoint = "/libraries/" & strDatabase & "/users"
                                        imobject = RestCall(strEndpoint, "POST", JsonConvert.SerializeObject(userObj))
                                        countUsersAdded += 1

                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Dim st As New StackTrace(ex, True)
                    Dim output As String = st.ToString()
                    output = output.Substring(output.IndexOf(":line ") + 6)
                    output = output.Replace(vbCrLf, "")
                    WriteLog(True, "ERROR: in user loop of APISyncUsers: Line number " & output & " : " & ex.Message, False)

                End Try
            Next
            ' countUsersInADGroup comes from SyncUsers and is the same for every library. The
            ' other three counters cover this library only.
            WriteLog(True, "(" & strDatabase & ") User Count:Users found in AD Group " & countUsersInADGroup.ToString, False)
            ' log here
            WriteLog(True, "(" & strDatabase & ") User Count:Users added " & countUsersAdded.ToString, False)
            WriteLog(True, "(" & strDatabase & ") User Count:Users updated " & countUsersUpdated.ToString, False)
            WriteLog(True, "(" & strDatabase & ") User Count:Users failed to add " & countUsersNotAdded.ToString, False)

            ' Compared under Option Compare Text, so "y" also turns the check on. The LDAP path is
            ' built from the job's ADServer value.
            If Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "CheckForDisabledADUsers", "Y") = "Y" Then
                CheckForDisabledADUsers("LDAP://" + Registry.GetValue(REGLOC & "\" & APPREG & "\" & strID, "ADServer", ""), strDatabase, strID)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns one ADSGroup per direct member of objGroupEntry that is a group, holding its
    ''' sAMAccountName, description and ADSI path. Users and deeper levels are not read. On error,
    ''' the groups found so far are returned.
    ''' </summary>
    Public Function GetSubGroups(ByVal objGroupEntry As DirectoryEntry) As ADSGroupCollection
        Dim subGroup As ADSGroup
        Dim childGroups As New ADSGroupCollection
        Dim m As Object
        Dim DirMember As DirectoryEntry


        Try
            For Each m In objGroupEntry.Invoke("members", Nothing)
                DirMember = New DirectoryEntry(m)
                If DirMember.SchemaClassName = "group" Then
                    subGroup = New ADSGroup
                    If Not (DirMember.Properties("samaccountname") Is Nothing) Then
                        subGroup.GroupID = CStr(DirMember.Properties("samaccountname").Value)
                    End If
                    If Not (DirMember.Properties("description") Is Nothing) Then
                        subGroup.FullName = CStr(DirMember.Properties("description").Value)
                    End If
                    subGroup.ADSPath = DirMember.Path
                    childGroups.Add(subGroup)
                Else
                    'skip users - not recursive
                End If
            Next
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in GetSubGroups: Line number " & output & " : " & ex.Message, False)
        End Try
        Return childGroups
    End Function

    ''' <summary>
    ''' Writes one timestamped line when verbose is True. When bolHeartBeat is True it writes only
    ''' the timestamp followed by "." and ignores strVal. It does nothing when no log is open, and
    ''' output reaches the file through the AutoFlush set in CreateLogFile.
    ''' </summary>
    Public Sub WriteLog(ByRef verbose As Boolean, ByRef strVal As String, ByRef bolHeartBeat As Boolean)
        Dim dtNow As Date
        If f Is Nothing Then
            Exit Sub
        End If
        dtNow = Now
        If bolHeartBeat = True Then
            f.WriteLine(CType(dtNow, String) & ".")
        Else
            If verbose Then
                f.WriteLine(CType(dtNow, String) & "  " & strVal)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the base64 text of sData's UTF-8 bytes. On error it logs and returns Nothing.
    ''' </summary>
    Private Function base64Encode(ByVal sData As String) As String
        Try
            Dim ByteArray(sData.Length - 1) As Byte
            ByteArray = System.Text.Encoding.UTF8.GetBytes(sData)

            Dim strBase64 As String = Convert.ToBase64String(ByteArray)

            Return strBase64
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim output As String = st.ToString()
            output = output.Substring(output.IndexOf(":line ") + 6)
            output = output.Replace(vbCrLf, "")
            WriteLog(True, "ERROR: in base64Encode: Line number " & output & " : " & ex.Message, False)
        End Try
    End Function
    ''' <summary>
    ''' Turns a stored base64 value back into text: decode the base64, try to unprotect the bytes,
    ''' then read them as UTF-8. Invalid base64 throws FormatException before the Try, so the
    ''' caller's handler must deal with it.
    ''' </summary>
    Public Function base64Decode(ByVal sData As String) As String
        ' Create a UTF8Encoding object.
        Dim encoder As New System.Text.UTF8Encoding()
        ' Create a decoder.
        Dim utf8Decoder As System.Text.Decoder = encoder.GetDecoder()

        Dim base64Byte() As Byte = System.Convert.FromBase64String(sData)
        ' The manager protects the passwords for this machine (DPAPI); one saved before that, or none, is read as it stands
        Try
            base64Byte = System.Security.Cryptography.ProtectedData.Unprotect(base64Byte, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
        Catch ex As System.Security.Cryptography.CryptographicException
        End Try

        ' A decoder from New UTF8Encoding() replaces invalid byte sequences instead of throwing,
        ' so bytes that were never UTF-8 still produce a string.
        Dim charCount As Integer = utf8Decoder.GetCharCount(base64Byte, 0, base64Byte.Length)
        Dim decodedChar(charCount - 1) As Char
        utf8Decoder.GetChars(base64Byte, 0, base64Byte.Length, decodedChar, 0)
        Dim result As New [String](decodedChar)
        Return result

    End Function

End Class
