''' <summary>
''' Each test builds the example's Integrator, which points at the stand-ins in build/core and at
''' the local PostgreSQL, calls one member and reads what arrived: the stand-ins' launch.log, the
''' repository evdavia.svd, a PostgreSQL table or the return value.
''' </summary>
<TestFixture>
Public Class LauncherTests

    ''' <summary>
    ''' SetUp rebuilds this for every test, so changes a test makes to the host or its specifics
    ''' don't carry over.
    ''' </summary>
    Private host As Integrator
    ''' <summary>
    ''' The same object as host.Specifics, cast so that tests can change its settable members.
    ''' </summary>
    Private specifics As HostSpecifics

    <SetUp>
    Public Sub SetUp()
        host = Program.BuildIntegrator()
        specifics = CType(host.Specifics, HostSpecifics)
        ' Each test starts with no launch.log, so the lines it reads come only from its own
        ' launches.
        File.Delete(LogPath)
    End Sub

    Private ReadOnly Property LogPath As String
        Get
            Return Path.Combine(host.CorePath, "launch.log")
        End Get
    End Property

    Private ReadOnly Property SvdPath As String
        Get
            Return Path.Combine(host.CorePath, "evdavia.svd")
        End Get
    End Property

    ''' <summary>Waits for the launch.log line that holds Fragment; Nothing after 20 seconds.</summary>
    Private Function LaunchLine(Fragment As String) As String
        ' 100 tries 200 ms apart make the 20 seconds. The first matching line is returned, so
        ' tests that launch twice match on distinct fragments.
        For attempt As Integer = 1 To 100
            If File.Exists(LogPath) Then
                Dim line As String = File.ReadAllLines(LogPath).FirstOrDefault(Function(l) l.Contains(Fragment))
                If line IsNot Nothing Then Return line
            End If
            Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    Private Function LaunchedNothing() As Boolean
        Thread.Sleep(1500)
        ' After 1.5 seconds, returns true when no log exists or every line is a NOACTION run,
        ' which only builds the repository.
        Return Not File.Exists(LogPath) OrElse File.ReadAllLines(LogPath).All(Function(l) l.Contains("NOACTION"))
    End Function

    Private Function Repository() As ALDATA.CData
        ' EnsureMetaDataExists runs first so that evdavia.svd exists before the connection is
        ' made. CData opens the connection on the first command.
        host.Launcher.EnsureMetaDataExists()
        Return New ALDATA.CData(host.Launcher.RepositoryConnectionString)
    End Function

    ''' <summary>Runs Action on the first dialog that opens, on the dialog's own thread.</summary>
    Private Shared Sub OnDialog(Action As Action(Of Form))
        ' A background thread, so it can't keep the test process alive. It waits for the modal
        ' dialog that the launch call will block on, so it must be started before that call.
        Dim driver As New Thread(
            Sub()
                For attempt As Integer = 1 To 100
                    ' ToArray copies OpenForms, which can change while the dialog opens. Only a
                    ' visible form counts.
                    Dim dialog As Form = Application.OpenForms.Cast(Of Form)().ToArray().FirstOrDefault(Function(f) f.Visible)
                    If dialog IsNot Nothing Then
                        ' Invoke runs Action on the thread that owns the dialog, as Windows Forms
                        ' controls require.
                        dialog.Invoke(Sub() Action(dialog))
                        Return
                    End If
                    Thread.Sleep(200)
                Next
            End Sub) With {.IsBackground = True}
        driver.Start()
    End Sub

    <TestCase("LaunchReportManager", "RMNG")>
    <TestCase("LaunchCommunity", "COMM")>
    <TestCase("LaunchOLAPManager", "OLAP")>
    <TestCase("LaunchETLManager", "ETL")>
    <TestCase("ResetTrial", "KILLTIMEBOMB")>
    <TestCase("LaunchLicenseManager", "LICMAN")>
    Public Sub EachModuleStartsTheEngine(Member As String, ModuleCode As String)
        CallByName(host.Launcher, Member, CallType.Method)
        ' The tenant code T-1 reaches the -J block with its hyphen written as [__], giving
        ' TENANT_CODE=T[__]1.
        Assert.That(LaunchLine("BICore.exe " & ModuleCode & " -Ijo"), Does.Contain("-J{TENANT_CODE=T[__]1}"))
    End Sub

    <Test>
    Public Sub LaunchReportPassesTheWholeCommandLine()
        ' The expected line, traced: -R with the id, then -I with the system user. Next comes -E
        ' with the password scrambled unsalted, so the text is the same on every run. Then the row
        ' mask in -9 with its condition as given, and the -J block with the database details as
        ' _private entries. Last is the visible session variable as _publicYear, whose value
        ' 2020-21 becomes 2020[__]21.
        host.Launcher.AddRowMask("orders.region", "<>N-S")
        host.SessionVariables.Add("Year", New Global.Evdavia.NET.Types.SessionVariable With {.Name = "Year", .Value = "2020-21", .VisibleAsSystemVariable = True})
        Assert.That(host.Launcher.LaunchReport(42), Iz.GreaterThan(0))
        Assert.That(LaunchLine("-R42"), Iz.EqualTo("BICore.exe -R42 -Ijo -E" & Global.Evdavia.NET.Security.StringScrambler.Scramble("secret", "SCRAMBLE_KEY_PLACEHOLDER", False) &
            " -9{ROWMASK:orders.region}{<>N-S} -J{TENANT_CODE=T[__]1}{DBTYPE=1}{_privateDBSERVER=localhost}{_privateDBCATALOG=evdavia}" &
            "{_privateDBUSER=evdavia}{_privateDBPASSWORD=evdavia}{_publicLANGCODE=en}{_publicYear=2020[__]21}"))
    End Sub

    <Test>
    Public Sub LaunchReportUnattendedUsesRU()
        ' The unattended form puts -RU before the id.
        host.Launcher.LaunchReportUnattended(7)
        Assert.That(LaunchLine("BICore.exe -RU7 -Ijo"), Iz.Not.Null)
    End Sub

    <Test>
    Public Sub DumpResourcesPassesTheLanguage()
        ' The language code is joined straight onto DUMPRES.
        host.DumpResources("de")
        Assert.That(LaunchLine("BICore.exe DUMPRESde"), Iz.Not.Null)
    End Sub

    <Test>
    Public Sub LicenseManagerWithBuiltInLicensingRunsSerialiseThroughPlelevate()
        ' With this set, two lines are expected: plelevate.exe's own line naming the command, and
        ' the BICore.exe SERIALISE run it starts.
        specifics.UsesEvdaviaLicensing = True
        host.Launcher.LaunchLicenseManager()
        Assert.That(LaunchLine("plelevate.exe"), Does.Contain("BICore.exe SERIALISE"))
        Assert.That(LaunchLine("BICore.exe SERIALISE"), Iz.Not.Null)
    End Sub

    <Test>
    Public Sub LicenceAndFeatureRulesNameTheWhiteLabels()
        ' The admin tool refuses even with the default 30 trial days, because every feature has 0
        ' licences. The report manager and ETL tool refuse only after the days drop to 0. Each
        ' feature switch is cleared just before the launch it should stop.
        Assert.That(Function() host.Launcher.LaunchAdministratorTool(), Throws.Exception.With.Message.EqualTo("Admin Console not licensed"))
        specifics.TrialMechanismDays = 0
        Assert.That(Function() host.Launcher.LaunchReportManager(), Throws.Exception.With.Message.EqualTo("Report Studio not licensed"))
        Assert.That(Function() host.Launcher.LaunchETLManager(), Throws.Exception.With.Message.EqualTo("Data Loader not licensed"))
        specifics.OLAP = False
        Assert.That(Function() host.Launcher.LaunchOLAPManager(), Throws.Exception.With.Message.EqualTo("Cube Studio is not supported by Example Host"))
        specifics.Community = False
        Assert.That(Function() host.Launcher.LaunchCommunity(), Throws.Exception.With.Message.EqualTo("Community module is not supported by Example Host"))
        specifics.Tenanting = False
        Assert.That(Function() host.Launcher.LaunchTenantViewer(), Throws.Exception.With.Message.EqualTo("Tenanting is not supported by Example Host"))
        specifics.SecurityManager = False
        Assert.That(Function() host.Launcher.LaunchSecurityManager(), Throws.Exception.With.Message.EqualTo("Security Manager is not supported by Example Host"))
        ' None of the refused calls may have started anything.
        Assert.That(LaunchedNothing())
    End Sub

    <Test>
    Public Sub HostVetoReturnsZeroAndStartsNothing()
        ' All before-launch events share Answer, so one setting vetoes all three launches.
        ' LaunchViewer returns 0 with no dialog driver running, so the veto comes before the
        ' report picker opens.
        specifics.Answer = ContinuationAction.Cancel
        Assert.That(host.Launcher.LaunchReportManager(), Iz.EqualTo(0))
        Assert.That(host.Launcher.LaunchSecurityManager(), Iz.EqualTo(0))
        Assert.That(host.Launcher.LaunchViewer(), Iz.EqualTo(0))
        Assert.That(LaunchedNothing())
    End Sub

    <Test>
    Public Sub MissingUserOrEngineOrDotThrows()
        ' A field name with no dot is rejected.
        Assert.That(Sub() host.Launcher.AddRowMask("region", "='N'"), Throws.Exception.With.Message.Contains("The FieldName region is not in"))
        host.SystemUser.User = ""
        Assert.That(Function() host.Launcher.LaunchReport(1), Throws.Exception.With.Message.Contains("[Integrator.SystemUser.User] must be set"))
        ' An empty user stops LaunchReport but not the license manager.
        Assert.That(host.Launcher.LaunchLicenseManager(), Iz.GreaterThan(0))
        host.SystemUser.User = "jo"
        ' The temporary folder holds no BICore.exe.
        host.CorePath = Path.GetTempPath()
        Assert.That(Function() host.Launcher.LaunchReportUnattended(1), Throws.Exception.With.Message.Contains("BICore.exe cannot be found"))
    End Sub

    <Test>
    Public Sub EnsureMetaDataExistsCreatesTheRepositoryThroughNoAction()
        ' Deleting the file makes EnsureMetaDataExists run BICore.exe NOACTION, which builds
        ' evdavia.svd from Repository.sql.
        File.Delete(SvdPath)
        host.Launcher.EnsureMetaDataExists()
        Assert.That(File.Exists(SvdPath) AndAlso LaunchLine("BICore.exe NOACTION") IsNot Nothing)
    End Sub

    <Test>
    Public Sub SecurityManagerGetsQuotedArgumentsAndSyncsUsers()
        Dim data As ALDATA.CData = Repository()
        ' Emptying users lets the last assertion see only the names synced by these launches.
        data.ExecuteScalar("DELETE FROM users")
        host.Launcher.OverrideSecurityManagerTitle = "Rights - T1"
        ' True, False, True, REPORTS gives -BYPASSLOGON=1 and -CHNGPSWD=1, with no flag for the
        ' False AllowAddUsers. The title arrives as one argument; the log shows it unquoted
        ' because it joins arguments with spaces.
        host.Launcher.LaunchSecurityManager(True, False, True, "REPORTS")
        ' With no AppCode, the expected argument is -APP=BICORE.
        host.Launcher.LaunchSecurityManager()
        Assert.That(LaunchLine("-APP=REPORTS"), Iz.EqualTo("ALSecurityManager.exe -REPOS=" & host.Specifics.Repository.Path & "\evdavia.svd -APP=REPORTS -TENANTCODE=T-1 -CULTURE=en -BYPASSLOGON=1 -CHNGPSWD=1 -TITLE=Rights - T1"))
        Assert.That(LaunchLine("-APP=BICORE"), Iz.Not.Null)
        ' Both names from SystemUserList, sorted, for tenant T-1.
        Assert.That(data.ExecuteScalar("SELECT group_concat(user_name) FROM (SELECT user_name FROM users WHERE tenant_code = 'T-1' ORDER BY user_name)"), Iz.EqualTo("ann,jo"))
        data.DisConnect()
    End Sub

    <Test>
    Public Sub TenantViewerGetsTheRepositoryPath()
        host.Launcher.LaunchTenantViewer()
        ' The viewer gets the full path of evdavia.svd in the core folder as its only argument.
        Assert.That(LaunchLine("ALTenantViewer.exe"), Iz.EqualTo("ALTenantViewer.exe " & SvdPath))
    End Sub

    <Test>
    Public Sub IntegratedDatabaseConnectsThroughTheRepositoryFormat()
        ' This only makes sure the repository exists. The integrated connection string is built
        ' from the repository's connection_type format.
        Repository().DisConnect()
        Assert.That(host.Launcher.IntegratedDatabaseConnectionString, Iz.EqualTo("Host=localhost;Database=evdavia;Username=evdavia;Password=evdavia"))
        Dim message As String = ""
        ' A good password connects. A wrong one returns False and fills the message with the
        ' server's error.
        Assert.That(host.Launcher.TestIntegratedDatabaseConnect(message), Iz.True)
        host.DatabaseConnectionDetails.Password = "wrong"
        Assert.That(host.Launcher.TestIntegratedDatabaseConnect(message), Iz.False)
        Assert.That(message, Does.Contain("password authentication failed"))
    End Sub

    <Test>
    Public Sub ValidateConnectDetailsReturnsTheHostsAnswer()
        ' A blank server makes the host answer Cancel, which is passed back unchanged.
        Assert.That(host.Launcher.ValidateConnectDetails("localhost", "evdavia", "evdavia", ""), Iz.EqualTo(ContinuationAction.Continue))
        Assert.That(host.Launcher.ValidateConnectDetails("", "evdavia", "evdavia", ""), Iz.EqualTo(ContinuationAction.Cancel))
    End Sub

    <Test>
    Public Sub IsSecurityOnFollowsMaster()
        Dim data As ALDATA.CData = Repository()
        ' -1 is Visual Basic's True, so security_on -1 reads as on and 0 as off.
        data.ExecuteScalar("UPDATE master SET security_on = -1")
        Assert.That(host.IsSecurityOn, Iz.True)
        data.ExecuteScalar("UPDATE master SET security_on = 0")
        Assert.That(host.IsSecurityOn, Iz.False)
        data.DisConnect()
    End Sub

    <Test>
    Public Sub RequiredEntitiesAreCreatedOnceAndFailuresNamed()
        Dim database As New ALDATA.CData(host.Launcher.IntegratedDatabaseConnectionString)
        ' Dropping the table first means the launches below must create it.
        database.ExecTransaction("DROP TABLE IF EXISTS host_orders")
        Dim entities As New RequiredEntities("host_orders", "CREATE TABLE host_orders (id INTEGER)")
        specifics.RequireIntegratedEntities = entities
        host.Launcher.LaunchReport(1)
        ' The second launch repeats the check with the table already present and must not fail.
        host.Launcher.LaunchReport(2)
        Assert.That(database.TableExists("host_orders"), Iz.True)
        ' The entry under host_orders is replaced by one named broken. The expected error uses the
        ' entity's Name, not its key.
        entities.EntityDefinitions("host_orders") = New RequiredEntities("broken", "CREATE TABLE broken (")
        Assert.That(Function() host.Launcher.LaunchReport(3), Throws.Exception.With.Message.StartWith("Exception creating/checking entities broken : "))
        database.DisConnect()
    End Sub

    <Test>
    Public Sub PasswordAutoGetUnlessTurnedOff()
        host.SystemUser.Password = ""
        host.Launcher.LaunchReport(5)
        ' An empty password sends PSWDAUTOGET=1 and leaves out -E. Setting NoPasswordAutoGet
        ' removes the flag.
        Assert.That(LaunchLine("-R5"), Does.Contain("{_privatePSWDAUTOGET=1}").And.Not.Contain("-E"))
        host.Launcher.NoPasswordAutoGet = True
        host.Launcher.LaunchReport(6)
        Assert.That(LaunchLine("-R6"), Does.Not.Contain("PSWDAUTOGET"))
    End Sub

    <Test>
    Public Sub DataDictionaryOpensTheLink()
        ' The link points at the tenant viewer executable, so its log line proves the link was
        ' opened.
        specifics.DataDictionaryLink = Path.Combine(host.CorePath, "TV", "ALTenantViewer.exe")
        host.Launcher.LaunchDataDictionary()
        Assert.That(LaunchLine("ALTenantViewer.exe"), Iz.Not.Null)
    End Sub

    <TestCase("LaunchReportRequest")>
    <TestCase("LaunchReportRequestUnattended")>
    Public Sub ReportRequestsStayBehindTheirLicence(Member As String)
        ' 1L passes a Long to match the RequestID parameter. RequestServerLicensed is False, so
        ' both calls refuse.
        Assert.That(Function() CallByName(host.Launcher, Member, CallType.Method, 1L), Throws.Exception.With.Message.EqualTo("Request Server is not licensed"))
        Assert.That(LaunchedNothing())
    End Sub

    <Test>
    Public Sub EncryptedRequestCommandIsBlowfishOfTheCommandAndLaunchesNothing()
        Dim data As ALDATA.CData = Repository()
        ' INSERT OR IGNORE lets the test rerun with request 5 already present.
        data.ExecuteScalar("INSERT OR IGNORE INTO requests (id) VALUES (5)")
        data.DisConnect()
        ' A missing request fails with its id in the message.
        Assert.That(Function() host.Launcher.GetCommandEncrypted_LaunchReportRequestUnattended(999), Throws.Exception.With.Message.Contains("999"))
        Dim encrypted As String = host.Launcher.GetCommandEncrypted_LaunchReportRequestUnattended(5)
        Dim cipher As New Org.BouncyCastle.Crypto.Paddings.PaddedBufferedBlockCipher(New Org.BouncyCastle.Crypto.Engines.BlowfishEngine())
        cipher.Init(False, New Org.BouncyCastle.Crypto.Parameters.KeyParameter(Text.Encoding.UTF8.GetBytes("COMMAND_KEY_PLACEHOLDER")))
        ' The result is upper-case hex, read two characters per byte and decrypted with the same
        ' Blowfish key.
        Dim plain() As Byte = cipher.DoFinal(Enumerable.Range(0, encrypted.Length \ 2).Select(Function(i) Convert.ToByte(encrypted.Substring(i * 2, 2), 16)).ToArray())
        ' The first 10 decrypted bytes are the salt. The command that follows starts with
        ' BICore.exe in the core folder, then the delimiter string shown, then -RQU with the
        ' request id.
        Assert.That(Text.Encoding.UTF8.GetString(plain, 10, plain.Length - 10), Does.StartWith(host.CorePath & "\BICore.exe<D3L!M!T3R> -RQU5 -Ijo -E"))
        Assert.That(LaunchedNothing())
    End Sub

    <Test>
    Public Sub ViewerLaunchesTheChosenReportOfTheTenant()
        Dim data As ALDATA.CData = Repository()
        ' Three reports, two of them in tenant T-1. Ordered by id, index 1 is report 12.
        data.ExecTransaction("DELETE FROM reports; INSERT INTO reports (id, tenant_code, name) VALUES (11, 'T-1', 'Sales'), (12, 'T-1', 'Stock'), (13, 'T-2', 'Other')")
        data.DisConnect()
        Dim shown As Integer
        OnDialog(Sub(dialog)
                     Dim list As ListBox = dialog.Controls.OfType(Of ListBox)().Single()
                     shown = list.Items.Count
                     list.SelectedIndex = 1
                     dialog.AcceptButton.PerformClick()
                 End Sub)
        Assert.That(host.Launcher.LaunchViewer(), Iz.GreaterThan(0))
        Assert.That(shown, Iz.EqualTo(2))
        Assert.That(LaunchLine("BICore.exe -R12 -Ijo"), Iz.Not.Null)
        File.Delete(LogPath)
        ' Cancel returns 0 and nothing is launched.
        OnDialog(Sub(dialog) CType(dialog.CancelButton, Button).PerformClick())
        Assert.That(host.Launcher.LaunchViewer(), Iz.EqualTo(0))
        Assert.That(LaunchedNothing())
    End Sub

    <Test>
    Public Sub DebugModeShowsTheCommandAndClearingItCancels()
        host.DebugSettings.ShellDebugMode = True
        ' With ShellDebugMode set, the launch first shows its command in a dialog. Accepting it
        ' unchanged launches.
        OnDialog(Sub(dialog) dialog.AcceptButton.PerformClick())
        Assert.That(host.Launcher.LaunchReport(8), Iz.GreaterThan(0))
        Assert.That(LaunchLine("-R8"), Iz.Not.Null)
        ' Clearing every text box and accepting cancels the launch, which returns 0.
        OnDialog(Sub(dialog)
                     For Each box As TextBox In dialog.Controls.OfType(Of TextBox)()
                         box.Text = ""
                     Next
                     dialog.AcceptButton.PerformClick()
                 End Sub)
        ' The log is cleared after the driver starts but before the launch, so only this launch
        ' can write to it.
        File.Delete(LogPath)
        Assert.That(host.Launcher.LaunchReport(9), Iz.EqualTo(0))
        Assert.That(LaunchedNothing())
    End Sub

    ''' <summary>A host's required tables, each with its creation script.</summary>
    Private Class RequiredEntities
        Implements IRequireEntites, IEntitySpecifier

        Public Sub New(Name As String, CreationScript As String)
            Me.Name = Name
            Me.CreationScript = CreationScript
            ' The entity adds itself to its own dictionary under its name, so one object is both
            ' the requirement list and its only entry.
            EntityDefinitions.Add(Name, Me)
        End Sub
        Public ReadOnly Property Name As String Implements IEntitySpecifier.Name
        Public ReadOnly Property CreationScript As String Implements IEntitySpecifier.CreationScript
        Public ReadOnly Property Required As Boolean = True Implements IRequireEntites.Required
        Public ReadOnly Property EntityDefinitions As New Dictionary(Of String, IEntitySpecifier) Implements IRequireEntites.EntityDefinitions
    End Class

End Class
