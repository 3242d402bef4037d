''' <summary>The host's answers to the library, in one plain class.</summary>
Public Class HostSpecifics
    Implements IIntegrationSpecifics, ILicensing, IAppEvents, IFeatureSupport, IWhiteLabelling, IRepository

    ''' <summary>
    ''' Program passes the core folder with a trailing separator. It is stored as given and read
    ''' back through IRepository.Path.
    ''' </summary>
    Public Sub New(RepositoryPath As String)
        Path = RepositoryPath
    End Sub

    ''' <summary>
    ''' Each of the five facet properties returns this same object. A setting changed on a
    ''' HostSpecifics instance, as the tests do after casting host.Specifics, is therefore seen
    ''' through every facet.
    ''' </summary>
    Public ReadOnly Property Licensing As ILicensing Implements IIntegrationSpecifics.Licensing
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property AppEvents As IAppEvents Implements IIntegrationSpecifics.AppEvents
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property FeautrueSupport As IFeatureSupport Implements IIntegrationSpecifics.FeautrueSupport
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property WhiteLabelling As IWhiteLabelling Implements IIntegrationSpecifics.WhiteLabelling
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property Repository As IRepository Implements IIntegrationSpecifics.Repository
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The tests expect the report manager to launch with these 30 days while no feature has a
    ''' licence, and to refuse once this is set to 0.
    ''' </summary>
    Public Property TrialMechanismDays As Integer = 30 Implements ILicensing.TrialMechanismDays
    ''' <summary>
    ''' When this is set, the tests expect LaunchLicenseManager to run BICore.exe SERIALISE through
    ''' plelevate.exe.
    ''' </summary>
    Public Property UsesEvdaviaLicensing As Boolean Implements ILicensing.UsesEvdaviaLicensing
    ''' <summary>
    ''' This is read-only and False, so the tests expect both report-request launches to be refused.
    ''' </summary>
    Public ReadOnly Property RequestServerLicensed As Boolean = False Implements ILicensing.RequestServerLicensed
    Public Property RepositoryConnectionString As String Implements ILicensing.RepositoryConnectionString
    Public Property IntegratedDBConnectionString As String Implements ILicensing.IntegratedDBConnectionString
    Public Property Users As String() = {"jo", "ann"}
    ''' <summary>
    ''' Returns the Users array itself. The security manager test expects these names in the
    ''' repository's users table after a launch.
    ''' </summary>
    Public Function SystemUserList() As String() Implements ILicensing.SystemUserList
        Return Users
    End Function

    ''' <summary>What every before-launch event answers.</summary>
    Public Property Answer As ContinuationAction = ContinuationAction.Continue
    ''' <summary>
    ''' One private method answers all six before-launch events because they share a signature. It
    ''' returns Answer whatever the arguments are.
    ''' </summary>
    Private Function Before(Cancel As Boolean, RepositoryConnectionString As String, IntegratedDBConnectionString As String) As ContinuationAction _
        Implements IAppEvents.BeforeReportManagerLaunch, IAppEvents.BeforeAdministratorToolLaunch, IAppEvents.BeforeOLAPManagerLaunch,
                   IAppEvents.BeforeReportViewerLaunch, IAppEvents.BeforeLicenseManagerLaunch, IAppEvents.BeforeSecurityManagerLaunch
        Return Answer
    End Function
    Public Function ValidateConnectDetails(Server As String, Catalog As String, User As String, Password As String) As ContinuationAction Implements IAppEvents.ValidateConnectDetails
        ' Returns Cancel when Server, Catalog or User is empty, and a Nothing string compares as
        ' empty. Password is not looked at. For example, ("", "evdavia", "evdavia", "") gives
        ' Cancel.
        Return If(Server > "" AndAlso Catalog > "" AndAlso User > "", ContinuationAction.Continue, ContinuationAction.Cancel)
    End Function

    ''' <summary>
    ''' All five feature switches start True. The tests clear each one to check the refusal it
    ''' causes.
    ''' </summary>
    Public Property Community As Boolean = True Implements IFeatureSupport.Community
    Public Property OLAP As Boolean = True Implements IFeatureSupport.OLAP
    Public Property ETL As Boolean = True Implements IFeatureSupport.ETL
    Public Property Tenanting As Boolean = True Implements IFeatureSupport.Tenanting
    Public Property SecurityManager As Boolean = True Implements IFeatureSupport.SecurityManager
    ''' <summary>
    ''' This is Nothing until a caller sets it. The tests put a RequiredEntities object here.
    ''' </summary>
    Public Property RequireIntegratedEntities As IRequireEntites Implements IFeatureSupport.RequireIntegratedEntities

    ''' <summary>
    ''' These labels and ProductName are what the tests expect in refusal messages, such as "Cube
    ''' Studio is not supported by Example Host".
    ''' </summary>
    Public ReadOnly Property ReportManagerAlias As String = "Report Studio" Implements IWhiteLabelling.ReportManagerAlias
    Public ReadOnly Property AdministratorAlias As String = "Admin Console" Implements IWhiteLabelling.AdministratorAlias
    Public ReadOnly Property OLAPManagerAlias As String = "Cube Studio" Implements IWhiteLabelling.OLAPManagerAlias
    Public ReadOnly Property ETLManagerAlias As String = "Data Loader" Implements IWhiteLabelling.ETLManagerAlias
    Public ReadOnly Property ProductName As String = "Example Host" Implements IWhiteLabelling.ProductName
    Public Property DataDictionaryLink As String = "" Implements IWhiteLabelling.DataDictionaryLink

    Public ReadOnly Property Path As String Implements IRepository.Path
End Class
