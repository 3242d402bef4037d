' The contract between a host program and this library: ILauncher is what the host calls, and
' the specifics interfaces are what the host implements and hands to the Integrator.
Namespace Global.Evdavia.NET.Integration.Interfaces

    ''' <summary>
    ''' Continue is bracketed because it is a Visual Basic keyword. A host answers 0 to go on and 1
    ''' to stop.
    ''' </summary>
    Public Enum ContinuationAction
        [Continue] = 0
        Cancel = 1
    End Enum

    ''' <summary>
    ''' What a host calls to start the library's tools. The tests read a result above 0 as a started
    ''' launch, and 0 as a veto or a cancelled choice.
    ''' </summary>
    Public Interface ILauncher
        Function LaunchReportManager() As Integer
        Function LaunchAdministratorTool() As Integer
        Function LaunchCommunity() As Integer
        Function LaunchOLAPManager() As Integer
        Function LaunchETLManager() As Integer
        Function LaunchViewer() As Integer
        Function LaunchLicenseManager() As Integer
        Function LaunchReport(ReportID As Long) As Integer
        Function LaunchReportUnattended(ReportID As Long) As Integer
        Function LaunchSecurityManager() As Integer
        ''' <summary>
        ''' Each overload adds one option. The tests show that True for the first and third options
        ''' gives -BYPASSLOGON=1 and -CHNGPSWD=1, and that AppCode gives -APP=, with BICORE when it
        ''' is omitted.
        ''' </summary>
        Function LaunchSecurityManager(BypassSecurityAdmiPassword As Boolean) As Integer
        Function LaunchSecurityManager(BypassSecurityAdmiPassword As Boolean, AllowAddUsers As Boolean) As Integer
        Function LaunchSecurityManager(BypassSecurityAdmiPassword As Boolean, AllowAddUsers As Boolean, AllowChangePasswords As Boolean) As Integer
        Function LaunchSecurityManager(BypassSecurityAdmiPassword As Boolean, AllowAddUsers As Boolean, AllowChangePasswords As Boolean, AppCode As String) As Integer
        Function LaunchTenantViewer() As Integer
        ReadOnly Property RepositoryConnectionString As String
        Sub ResetTrial()
        ''' <summary>
        ''' The tests keep the request members behind ILicensing.RequestServerLicensed. The
        ''' encrypted variant returns the command instead of starting it.
        ''' </summary>
        Function LaunchReportRequest(RequestID As Long) As Integer
        Function LaunchReportRequestUnattended(RequestID As Long) As Integer
        Function GetCommandEncrypted_LaunchReportRequestUnattended(RequestID As Long) As String
        Sub AddRowMask(FieldName As String, Condition As String)
        ReadOnly Property IntegratedDatabaseConnectionString As String
        ''' <summary>
        ''' ByRef: on failure the message receives the connection error, as the tests expect for a
        ''' wrong password.
        ''' </summary>
        Function TestIntegratedDatabaseConnect(ByRef ConnectErrorMessage As String) As Boolean
        Function ValidateConnectDetails(Server As String, Catalog As String, User As String, Password As String) As ContinuationAction
        Function LaunchDataDictionary() As Integer
        Property OverrideSecurityManagerTitle As String
    End Interface

    ''' <summary>
    ''' One table a host needs in its integrated database: its name and the script that creates it.
    ''' </summary>
    Public Interface IEntitySpecifier
        ReadOnly Property Name As String
        ReadOnly Property CreationScript As String
    End Interface

    ''' <summary>
    ''' EntityDefinitions is keyed by name. The tests expect a failing creation script to be
    ''' reported with the entity's Name, not its key.
    ''' </summary>
    Public Interface IRequireEntites
        ReadOnly Property Required As Boolean
        ReadOnly Property EntityDefinitions As Dictionary(Of String, IEntitySpecifier)
    End Interface

    ''' <summary>What the host implements and hands to Integrator.Specifics.</summary>
    Public Interface IIntegrationSpecifics
        ''' <summary>
        ''' The five facets may all be one object, as HostSpecifics returns itself for each.
        ''' </summary>
        ReadOnly Property Licensing As ILicensing
        ReadOnly Property AppEvents As IAppEvents
        ReadOnly Property FeautrueSupport As IFeatureSupport
        ReadOnly Property WhiteLabelling As IWhiteLabelling
        ReadOnly Property Repository As IRepository
    End Interface

    Public Interface ILicensing
        ReadOnly Property TrialMechanismDays As Integer
        ReadOnly Property UsesEvdaviaLicensing As Boolean
        ReadOnly Property RequestServerLicensed As Boolean
        ''' <summary>
        ''' The two connection strings are read-write, unlike the other licensing members.
        ''' </summary>
        Property RepositoryConnectionString As String
        Property IntegratedDBConnectionString As String
        Function SystemUserList() As String()
    End Interface

    Public Interface IAppEvents
        ''' <summary>
        ''' All six before-launch events share one signature, so a host can implement them with a
        ''' single method.
        ''' </summary>
        Function BeforeReportManagerLaunch(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction
        Function BeforeAdministratorToolLaunch(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction
        Function BeforeOLAPManagerLaunch(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction
        Function BeforeReportViewerLaunch(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction
        Function BeforeLicenseManagerLaunch(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction
        Function BeforeSecurityManagerLaunch(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction
        ''' <summary>
        ''' Called through ILauncher.ValidateConnectDetails. The tests expect that call to return
        ''' the host's answer unchanged.
        ''' </summary>
        Function ValidateConnectDetails(Server As String, Catalog As String, User As String, Password As String) As ContinuationAction
    End Interface

    Public Interface IFeatureSupport
        ReadOnly Property Community As Boolean
        ReadOnly Property OLAP As Boolean
        ReadOnly Property ETL As Boolean
        ReadOnly Property Tenanting As Boolean
        ReadOnly Property SecurityManager As Boolean
        ReadOnly Property RequireIntegratedEntities As IRequireEntites
    End Interface

    ''' <summary>
    ''' The tests expect these names in refusal messages. DataDictionaryLink is what
    ''' LaunchDataDictionary opens.
    ''' </summary>
    Public Interface IWhiteLabelling
        ReadOnly Property ReportManagerAlias As String
        ReadOnly Property AdministratorAlias As String
        ReadOnly Property OLAPManagerAlias As String
        ReadOnly Property ETLManagerAlias As String
        ReadOnly Property ProductName As String
        ReadOnly Property DataDictionaryLink As String
    End Interface

    ''' <summary>
    ''' The folder holding the repository file evdavia.svd, which the tenant viewer receives as a
    ''' path.
    ''' </summary>
    Public Interface IRepository
        ReadOnly Property Path As String
    End Interface

End Namespace
