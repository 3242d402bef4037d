''' <summary>
''' What a host creates: it holds the host's specifics and session details, and hands out the
''' Launcher that reads them through Parent.
''' </summary>
Public Class Integrator

    Public Property Specifics As Interfaces.IIntegrationSpecifics
    Public Property LanguageCode As String = ""
    Public Property TenantCode As String = ""
    Public Property RepositoryCode As String = ""
    Public Property CorePath As String = ""
    Public Property SystemUser As New SystemUserDetails
    Public Property DatabaseConnectionDetails As New ConnectionDetails
    Public Property SessionVariables As New Dictionary(Of String, Global.Evdavia.NET.Types.SessionVariable)
    Public Property DebugSettings As New DebugOptions

    Public Class SystemUserDetails
        Public Property User As String = ""
        Public Property Password As String = ""
    End Class

    Public Class ConnectionDetails
        ''' <summary>The connection_type id in the repository whose format builds the connection string.</summary>
        Public Property ConnectionType As Integer
        Public Property Server As String = ""
        Public Property Catalog As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property PasswordToPassToCore As String = ""
    End Class

    Public Class DebugOptions
        Public Property ShellDebugMode As Boolean
    End Class

    ''' <summary>Created once, with Parent set to this Integrator.</summary>
    Public ReadOnly Property Launcher As Global.Evdavia.NET.Integration.SDK.Launcher
        Get
            If moLauncher Is Nothing Then moLauncher = New Global.Evdavia.NET.Integration.SDK.Launcher With {.Parent = Me}
            Return moLauncher
        End Get
    End Property
    Private moLauncher As Global.Evdavia.NET.Integration.SDK.Launcher

    Public Function ReportManagerLicenses() As Integer
        Return Global.Stubs.LicenceServer.Licences("RMNG")
    End Function

    Public Function AdminToolLicense() As Boolean
        Return Global.Stubs.LicenceServer.Licences("ADMIN") > 0
    End Function

    Public Function OLAPLicense() As Boolean
        Return Global.Stubs.LicenceServer.Licences("OLAP") > 0
    End Function

    Public Function ETLLicensed() As Boolean
        Return Global.Stubs.LicenceServer.Licences("ETL") > 0
    End Function

    Public Sub DumpResources(LangCode As String)
        Launcher.DumpResources(LangCode)
    End Sub

    Public ReadOnly Property IsSecurityOn As Boolean
        Get
            Return Launcher.IsSecurityOn
        End Get
    End Property

    ''' <summary>
    ''' Adds each user that the repository's users table lacks for the tenant. Passwords(i), when
    ''' given, is user i's password; otherwise DefaultPassword is stored.
    ''' </summary>
    Public Sub SyncUsers(Users() As String, Passwords() As String, DefaultPassword As String, TenantCode As String)
        Dim data As New Global.ALDATA.CData(Launcher.RepositoryConnectionString)
        Try
            For i As Integer = 0 To Users.Length - 1
                If data.ExecuteScalar("SELECT COUNT(*) FROM users WHERE tenant_code = @p0 AND user_name = @p1", TenantCode & "", Users(i)) = 0 Then
                    Dim password As String = If(Passwords IsNot Nothing AndAlso i < Passwords.Length, Passwords(i), DefaultPassword)
                    data.ExecuteScalar("INSERT INTO users (tenant_code, user_name, password) VALUES (@p0, @p1, @p2)", TenantCode & "", Users(i), password & "")
                End If
            Next
        Finally
            data.DisConnect()
        End Try
    End Sub

End Class
