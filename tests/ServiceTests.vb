Imports System.IO
Imports ADSyncService

' The service's jobs through Service1's own start, timer pass and stop,
' against the DMS stand-in and a directory for the Active Directory stand-in.
Public Class ServiceTests
    Inherits RegistryTest

    ''' <summary>
    ''' ACTIVE starts with existing users at levels 2 or 6, one of them external, and with the
    ''' groups LAWYERS and EXTCOUNSELOLD. One LAWYERS member, FORMER, is absent from the directory.
    ''' ARCHIVE is empty, and each test compares a pass's changes against these starting values.
    ''' </summary>
    Private Const Data As String = "{""customer_id"": 7, ""logins"": {""wsadmin"": ""Secret-Pass1""}, ""libraries"": {" &
        """ACTIVE"": {""users"": [" &
        "{""id"": ""AJONES"", ""full_name"": ""A. Jones"", ""allow_logon"": true, ""user_nos"": 2}, {""id"": ""JSMITHSON"", ""user_nos"": 2}," &
        "{""id"": ""OTIMER"", ""email"": ""old.timer@example.local"", ""allow_logon"": true, ""user_nos"": 6}," &
        "{""id"": ""LIVE"", ""allow_logon"": true, ""user_nos"": 6}," &
        "{""id"": ""FORMER"", ""user_nos"": 6}, {""id"": ""KINHOUSE"", ""user_nos"": 6}," &
        "{""id"": ""ECOUNSEL"", ""is_external"": true, ""user_nos"": 6}]," &
        """groups"": [{""id"": ""LAWYERS"", ""full_name"": ""Lawyers"", ""group_nos"": 2, ""members"": [""AJONES"", ""FORMER"", ""ECOUNSEL"", ""KINHOUSE""]}, {""id"": ""EXTCOUNSELOLD"", ""group_nos"": 2}]}," &
        """ARCHIVE"": {""users"": [], ""groups"": []}}}"
    ''' <summary>
    ''' The log folder sits under the test's directory and is written to the LogDirectory setting,
    ''' so Log can read the service's file from it.
    ''' </summary>
    Private ReadOnly logs As String = Path.Combine(Directory, "logs")
    ''' <summary>
    ''' One stub per test instance serves the constructor's settings and every assertion, and
    ''' Dispose releases it.
    ''' </summary>
    Private ReadOnly dms As New DmsStub(Data)

    Public Sub New()
        ' The directory is stored under dc1, the name the staff job uses as its ADServer.
        WriteDirectory("dc1", Ldif(""))
        ' The root settings hold the stub's URL, the login, the protected password, a 45-second
        ' interval and the log folder.
        SetValues("", "Server", dms.Url, "LoginUser", "wsadmin", "Password", Protect("Secret-Pass1"), "IntervalInSeconds", "45", "LogDirectory", logs)
        ' The staff job covers both libraries with ACTIVE as default database. Tests change single
        ' values of this key before a pass to reach the other branches.
        SetValues("\staff", "Enabled", "Y", "ADServer", "dc1", "Port", "389", "Database", "ACTIVE,ARCHIVE", "DefaultDatabase", "ACTIVE",
                  "Users", "LDAP://dc1/CN=DMS Users,OU=Groups,DC=example,DC=local", "Groups", "LDAP://dc1/CN=DMS Groups,OU=Groups,DC=example,DC=local",
                  "NewUserPassword", Protect("Welcome-2026"), "ExternalUsers", "N", "RemoveWrongMembers", "Y", "PreventNOSOverwriting", "N",
                  "CheckForDisabledADUsers", "Y", "ClearEmailAddressForDisabledUsers", "Y")
        ' Maps four attributes: account name, display name, mail and office. These become the
        ' synced users' name, full name, e-mail and location.
        SetValues("\staff\ADMapping", "Name", "SAMAccountName", "FullName", "displayName", "Email", "mail", "Location", "physicalDeliveryOfficeName")
    End Sub

    ' DMS Users holds four users and the nested group Contractors; Lawyers and External Counsel are
    ' the groups inside DMS Groups; PBROWN and OTIMER are disabled; Ext Contact is a contact, with no
    ' account name. contractorsAlso adds members to Contractors, separated by ",,".
    Private Shared Function Ldif(ByVal contractorsAlso As String) As String
        ' Each entry splits on "/" into display name, account name, userAccountControl and office,
        ' and a line feed is appended as format argument {4}. An entry ending "/514/" gives an
        ' empty office and a disabled account, since 514 is 512 plus the disabled flag 2.
        Dim users As String = String.Join("", {"John Smith/JSMITH/512/London", "Anna Jones/AJONES/512/", "Peter Brown/PBROWN/514/", "Mary Ann/MARY ANN/512/",
                                               "Old Timer/OTIMER/514/", "Live User/LIVE/512/", "Carl Sub/CSUB/512/", "Ken Inhouse/KINHOUSE/512/", "Eve Counsel/ECOUNSEL/512/"}.Select(
            Function(u) String.Format("dn: CN={0},OU=Staff,DC=example,DC=local{4}objectClass: top{4}objectClass: user{4}sAMAccountName: {1}{4}displayName: {0}{4}mail: {1}@example.local{4}userAccountControl: {2}{4}physicalDeliveryOfficeName: {3}{4}{4}",
                                      u.Split("/"c).Concat({vbLf}).ToArray)))
        ' The contact record has no sAMAccountName. For Contractors, an empty contractorsAlso
        ' leaves "OU=Staff,," at the end, which TrimEnd strips, giving one member. A non-empty
        ' value joins through ",," and splits into two members.
        Return users & "dn: CN=Ext Contact,OU=Staff,DC=example,DC=local" & vbLf & "objectClass: top" & vbLf & "objectClass: contact" & vbLf & "displayName: Ext Contact" & vbLf & vbLf &
            Group("DMS Users", "DMSUSERS", "", "CN=John Smith,OU=Staff", "CN=Anna Jones,OU=Staff", "CN=Peter Brown,OU=Staff", "CN=Mary Ann,OU=Staff", "CN=Contractors,OU=Groups") &
            Group("Contractors", "CONTRACTORS", "", ("CN=Carl Sub,OU=Staff,," & contractorsAlso).TrimEnd(","c).Split({",,"}, StringSplitOptions.None)) &
            Group("DMS Groups", "DMSGROUPS", "", "CN=Lawyers,OU=Groups", "CN=External Counsel,OU=Groups") &
            Group("Lawyers", "LAWYERS", "Lawyers of the firm", "CN=John Smith,OU=Staff", "CN=Anna Jones,OU=Staff", "CN=Eve Counsel,OU=Staff", "CN=Ken Inhouse,OU=Staff") &
            Group("External Counsel", "EXTCOUNSEL", "", "CN=Eve Counsel,OU=Staff", "CN=Carl Sub,OU=Staff")
    End Function

    Private Shared Function Group(ByVal cn As String, ByVal sam As String, ByVal description As String, ByVal ParamArray members As String()) As String
        ' Builds one group record: its sAMAccountName, an optional description line, and one
        ' member line per relative name completed with the domain components. A blank line ends
        ' the record. A description becomes the group's library full name; without one, the
        ' account name is used.
        Return "dn: CN=" & cn & ",OU=Groups,DC=example,DC=local" & vbLf & "objectClass: top" & vbLf & "objectClass: group" & vbLf & "sAMAccountName: " & sam & vbLf &
            If(description = "", "", "description: " & description & vbLf) &
            String.Join("", members.Select(Function(m) "member: " & m & ",DC=example,DC=local" & vbLf)) & vbLf
    End Function

    ' One timer pass as the service's timer runs it; gives the log's lines without their time stamps.
    Private Function Pass(Optional ByVal service As Service1 = Nothing) As String()
        ' A service passed in is used as is, so the caller can inspect it after the pass.
        service = If(service, New Service1)
        ' The private field t gets a 30-second timer. The pass then sets it to the configured
        ' interval, so 45 seconds gives 45000.
        SetPrivateField(service, "t", New Timers.Timer(30000))
        ' The log file must exist before TimerFired writes to it, and OnStop runs before the file
        ' is read.
        CallPrivate(service, "CreateLogFile")
        CallPrivate(service, "TimerFired", Nothing, Nothing)
        CallPrivate(service, "OnStop")
        Return Log()
    End Function

    Private Function Log() As String()
        ' Each line loses everything up to and including its first double space, which the
        ' assertions treat as the time stamp.
        Return File.ReadAllLines(Path.Combine(logs, "ADSyncServiceLog.txt")).Select(Function(line) line.Substring(line.IndexOf("  ") + 2)).ToArray
    End Function

    ''' <summary>
    ''' The stub is disposed first, then the base class does its own cleanup.
    ''' </summary>
    Public Overrides Sub Dispose()
        dms.Dispose()
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub StartOpensTheLogAndStartsTheTimerAndStopClosesTheLog()
        Dim service As New Service1
        ' The empty argument array is wrapped in an Object array so it arrives as OnStart's single
        ' parameter.
        CallPrivate(service, "OnStart", New Object() {New String() {}})
        Dim timer As Timers.Timer = PrivateField(service, "t")
        Assert.True(timer.Enabled)
        ' Disposing the started timer at once keeps it from firing while the test runs.
        timer.Dispose()
        Assert.StartsWith("Install Directory: ", Log()(0))
        CallPrivate(service, "OnStop")
        ' After OnStop, the private field f is Nothing.
        Assert.Null(PrivateField(service, "f"))
    End Sub

    <Fact>
    Public Sub TimerPassRunsTheFirstEnabledJobOnlyWhenUnlicensedThenStops()
        ' A second enabled job, zulu, makes the unlicensed one-job limit visible.
        SetValues("\zulu", "Enabled", "Y")
        Dim service As New Service1
        Dim lines As String() = Pass(service)
        Dim timer As Timers.Timer = PrivateField(service, "t")
        ' IntervalInSeconds 45 gives 45000 ms in place of Pass's 30000. The timer is disabled once
        ' the pass and OnStop are done.
        Assert.Equal({45000.0, 0.0}, {timer.Interval, If(timer.Enabled, 1.0, 0.0)})
        Dim domain As String = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.DomainName
        Assert.Contains("Timer Fired, intervals of 45 seconds", lines)
        Assert.Contains(domain & " - No AD Sync license found", lines)
        Assert.Contains("******** Warning: This version of ADSync is unlicensed for domain " & domain & ". Scheduling of jobs will not work and only 1 job/1 database will be processed", lines)
        Assert.Contains("Connected to server " & dms.Url & " as user wsadmin", lines)
        ' Exactly one job was processed, although two are enabled.
        Assert.Single(lines, Function(l) l.StartsWith("Processing Job"))
    End Sub

    <Fact>
    Public Sub UserSyncAddsAndUpdatesTheMappedUsersOfTheGroupAndItsNestedGroups()
        ' The users come from DMS Users: four direct members plus one through the nested
        ' Contractors group.
        Dim lines As String() = Pass()
        Dim john As Dictionary(Of String, Object) = dms.User("ACTIVE", "JSMITH")
        ' Location comes from the office attribute, and user_domain from the DN without its CN.
        ' preferred_library is the default database, doc_server is DEFSERVER although the job sets
        ' no DocFileServer, and user_password is NewUserPassword unprotected.
        Assert.Equal({"John Smith", "JSMITH@example.local", "London", "OU=Staff,DC=example,DC=local", "ACTIVE", "DEFSERVER", "Welcome-2026"},
                     {john("full_name"), john("email"), john("location"), john("user_domain"), john("preferred_library"), john("doc_server"), john("user_password")})
        ' New users get logon, internal status and level 6. The existing user's level 2 is
        ' overwritten with 6 because PreventNOSOverwriting is N.
        Assert.Equal({True, False, 6}, {john("allow_logon"), john("is_external"), john("user_nos")})
        Dim anna As Dictionary(Of String, Object) = dms.User("ACTIVE", "AJONES")
        Assert.Equal({"Anna Jones", 6}, {anna("full_name"), anna("user_nos")})
        Dim peter As Dictionary(Of String, Object) = dms.User("ACTIVE", "PBROWN")
        ' The disabled AD account is added without logon. Because
        ' ClearEmailAddressForDisabledUsers is Y, its e-mail is empty.
        Assert.Equal({False, ""}, {peter("allow_logon"), peter("email")})
        Assert.NotNull(dms.User("ACTIVE", "CSUB"))
        ' An account name containing a space is refused and logged. Users go only to ACTIVE, so
        ' ARCHIVE stays empty.
        Assert.Null(dms.User("ACTIVE", "MARY ANN"))
        Assert.Empty(dms.Get("/libraries/ARCHIVE/users"))
        Assert.Contains("(ACTIVE from AD Group LDAP://dc1/CN=DMS Users,OU=Groups,DC=example,DC=local) Unable to process user MARY ANN, user ID must not contain spaces", lines)
        ' Substring(20) drops the "(ACTIVE) User Count:" prefix. Of 5 users found, 3 are added
        ' (new, disabled, nested member), 1 is updated (already in the library) and 1 fails (the
        ' name with a space).
        Assert.Equal({"Users found in AD Group 5", "Users added 3", "Users updated 1", "Users failed to add 1"},
                     lines.Where(Function(l) l.StartsWith("(ACTIVE) User Count:")).Select(Function(l) l.Substring(20)))
    End Sub

    <Fact>
    Public Sub DisabledUsersCheckTurnsOffLogonOfLibraryUsersDisabledInAD()
        Dim lines As String() = Pass()
        ' OTIMER has logon in the library but is disabled in AD and not in DMS Users, so only the
        ' disabled-users check reaches it.
        Dim old As Dictionary(Of String, Object) = dms.User("ACTIVE", "OTIMER")
        Assert.Equal({False, ""}, {old("allow_logon"), old("email")})
        ' LIVE is enabled in AD, so it keeps its logon.
        Assert.True(CBool(dms.User("ACTIVE", "LIVE")("allow_logon")))
        Assert.Contains("(ACTIVE) User OTIMER disabled", lines)
    End Sub

    <Fact>
    Public Sub DisabledUsersCheckKeepsTheEmailAndCanBeTurnedOff()
        ' With clearing off, e-mail survives both for the library's disabled user and for the
        ' newly added disabled account.
        SetValues("\staff", "ClearEmailAddressForDisabledUsers", "N")
        Pass()
        Assert.Equal({False, "old.timer@example.local", "PBROWN@example.local"}, {dms.User("ACTIVE", "OTIMER")("allow_logon"), dms.User("ACTIVE", "OTIMER")("email"), dms.User("ACTIVE", "PBROWN")("email")})
        SetValues("\staff", "CheckForDisabledADUsers", "N")
        ' Deleting the log leaves the second Pass's lines as the only ones read.
        File.Delete(Path.Combine(logs, "ADSyncServiceLog.txt"))
        Dim lines As String() = Pass()
        ' With the check off, its heading never appears.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("Checking for disabled users"))
    End Sub

    <Fact>
    Public Sub GroupSyncCreatesOrUpdatesEachGroupAndSyncsItsMembers()
        Dim lines As String() = Pass()
        ' LAWYERS already existed; it takes its AD description as full name, level 6 and internal
        ' status.
        Dim lawyers As Dictionary(Of String, Object) = dms.Get("/libraries/ACTIVE/groups?alias=LAWYERS")(0)
        Assert.Equal({"Lawyers of the firm", 6, False}, {lawyers("full_name"), lawyers("group_nos"), lawyers("is_external")})
        ' EXTCOUNSEL is new and has no description, so its account name becomes its full name. The
        ' "groups" argument makes dms.User read a group.
        Dim counsel As Dictionary(Of String, Object) = dms.User("ACTIVE", "EXTCOUNSEL", "groups")
        Assert.Equal({"EXTCOUNSEL", 6, False}, {counsel("full_name"), counsel("group_nos"), counsel("is_external")})
        ' FORMER is gone from AD and ECOUNSEL is external, so both leave the internal group. The
        ' one new AD member is added, leaving three.
        Assert.Equal({"AJONES", "JSMITH", "KINHOUSE"}, dms.Members("ACTIVE", "LAWYERS"))
        ' ECOUNSEL is external in the library, so of the group's two AD members only CSUB ends up
        ' in it.
        Assert.Equal({"CSUB"}, dms.Members("ACTIVE", "EXTCOUNSEL"))
        Assert.Contains("(ACTIVE:LAWYERS) No longer in AD group, removing user FORMER from group LAWYERS", lines)
        Assert.Contains("(ACTIVE:LAWYERS from AD Group LDAP://dc1/CN=Lawyers,OU=Groups,DC=example,DC=local) Removing external user ECOUNSEL found in internal group LAWYERS", lines)
        ' Substring(29) drops the "(ACTIVE:LAWYERS) Group Count:" prefix. The counts are: four AD
        ' members, ECOUNSEL removed as external, FORMER removed for the AD change, one added, one
        ' not added, and three remaining.
        Assert.Equal({"Users found in AD Group 4", "External users removed from internal group 1", "External users kept in internal group 0", "Users removed from group due to AD change 1",
                      "Users added to DMS group 1", "Users not added to DMS Group 1", "Users now in DMS Group 3"},
                     lines.Where(Function(l) l.StartsWith("(ACTIVE:LAWYERS) Group Count:")).Select(Function(l) l.Substring(29)))
    End Sub

    <Fact>
    Public Sub WrongMembersAreKeptWhenRemoveWrongMembersIsOffInAnExternalJob()
        ' ExternalUsers Y makes the synced users and groups external. RemoveWrongMembers N keeps
        ' members of the wrong kind.
        SetValues("\staff", "RemoveWrongMembers", "N", "ExternalUsers", "Y")
        Dim lines As String() = Pass()
        Assert.True(CBool(dms.Get("/libraries/ACTIVE/groups?alias=LAWYERS")(0)("is_external")))
        Assert.True(CBool(dms.User("ACTIVE", "JSMITH")("is_external")))
        ' ECOUNSEL stays, while FORMER still leaves: removal for an AD change happens even with
        ' RemoveWrongMembers off.
        Assert.Equal({"AJONES", "ECOUNSEL", "JSMITH", "KINHOUSE"}, dms.Members("ACTIVE", "LAWYERS"))
        ' KINHOUSE is internal in the library and not in DMS Users, so it is the single internal
        ' user kept in the now external group.
        Assert.Contains("(ACTIVE:LAWYERS) Group Count:Internal users kept in external group 1", lines)
    End Sub

    <Fact>
    Public Sub PreventNOSOverwritingKeepsTheLibrarysNOS()
        SetValues("\staff", "PreventNOSOverwriting", "Y")
        Pass()
        ' Both values keep the library's 2 instead of the 6 a pass otherwise writes.
        Assert.Equal({2, 2}, {dms.User("ACTIVE", "AJONES")("user_nos"), dms.Get("/libraries/ACTIVE/groups?alias=LAWYERS")(0)("group_nos")})
    End Sub

    <Fact>
    Public Sub MissingDefaultDatabaseSkipsTheUsersButNotTheGroups()
        ' NOPE names no library.
        SetValues("\staff", "DefaultDatabase", "NOPE")
        Dim lines As String() = Pass()
        ' The user step is skipped, and the log names the job.
        Assert.Contains("Default Database NOPE does not exist. Unable to synchronise users for job id : staff", lines)
        Assert.Null(dms.User("ACTIVE", "JSMITH"))
        ' The group step still runs and removes FORMER.
        Assert.DoesNotContain("FORMER", dms.Members("ACTIVE", "LAWYERS"))
    End Sub

    <Fact>
    Public Sub NestedGroupsAreFollowedOnceEachEvenInACycle()
        ' Contractors now also contains DMS Users, forming a loop. The pass must still end and
        ' count each of the five users once.
        WriteDirectory("dc1", Ldif("CN=DMS Users,OU=Groups,,CN=Carl Sub,OU=Staff"))
        Dim lines As String() = Pass()
        Assert.Contains("Synchronising users from CN=DMS Users : 5 users", lines)
        Assert.NotNull(dms.User("ACTIVE", "CSUB"))
    End Sub

    <Fact>
    Public Sub AMemberWithoutTheMappedNameIsPassedOverAndTheOthersAreSynced()
        ' Adds the contact, which has no sAMAccountName, to Contractors.
        WriteDirectory("dc1", Ldif("CN=Ext Contact,OU=Staff"))
        Pass()
        Assert.NotNull(dms.User("ACTIVE", "JSMITH"))
        Assert.NotNull(dms.User("ACTIVE", "CSUB"))
    End Sub

    <Fact>
    Public Sub ASyncPassThatFailsLeavesTheNextPassFree()
        ' "#" replaces the protected password, so the first SyncProcess logs an ERROR line.
        SetValues("", "Password", "#")
        Dim service As New Service1
        SetPrivateField(service, "t", New Timers.Timer(30000))
        CallPrivate(service, "CreateLogFile")
        CallPrivate(service, "SyncProcess")
        ' With the protected password restored, a second call on the same service must process the
        ' staff job, showing the failed pass blocked nothing.
        SetValues("", "Password", Protect("Secret-Pass1"))
        CallPrivate(service, "SyncProcess")
        CallPrivate(service, "OnStop")
        Assert.Contains(Log(), Function(l) l.StartsWith("ERROR: in SyncProcess"))
        Assert.Contains("Processing Job staff", Log())
    End Sub

    <Fact>
    Public Sub LogIsRenamedPastItsMaximumSizeAndOldLogsAreRemoved()
        IO.Directory.CreateDirectory(logs)
        ' 3000 bytes is over the 2 KB limit set below (2048 bytes), so CreateLogFile renames the
        ' existing log.
        File.WriteAllText(Path.Combine(logs, "ADSyncServiceLog.txt"), New String("x"c, 3000))
        Dim old As String = Path.Combine(logs, "ADSyncServiceLog_20200101000000.txt")
        File.WriteAllText(old, "old")
        ' Being 101 days old gets this rotated log deleted.
        File.SetLastWriteTime(old, Now.AddDays(-101))
        SetValues("", "MaxLogSizeKb", "2")
        Dim service As New Service1
        CallPrivate(service, "CreateLogFile")
        CallPrivate(service, "OnStop")
        Assert.False(File.Exists(old))
        ' The deleted file would also match this pattern, so Single passes only after its removal.
        Dim renamed As String() = IO.Directory.GetFiles(logs, "ADSyncServiceLog_*.txt")
        Assert.Equal(3000, New FileInfo(Assert.Single(renamed)).Length)
        ' The renamed file carries a 14-digit stamp.
        Assert.Matches("ADSyncServiceLog_\d{14}\.txt$", renamed(0))
        ' A new log file is started, and its first line is the install directory.
        Assert.StartsWith("Install Directory: ", Log()(0))
    End Sub
End Class
