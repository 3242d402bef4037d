''' <summary>
''' Calls the Integrator or Launcher member named on the command line with the arguments that
''' follow, for example "LaunchReport 42". Several calls join with "+", as in
''' "AddRowMask orders.region ='N' + LaunchReport 42". Prints each result or exception message.
''' </summary>
Public Module Program

    ''' <summary>
    ''' The repository folder is the core folder. It ends in a separator, so the unquoted svd path
    ''' that Launcher hands to the tenant viewer keeps one when Mono splits the arguments.
    ''' </summary>
    Public Function BuildIntegrator() As Integrator
        Dim settings As Specialized.NameValueCollection = Configuration.ConfigurationManager.AppSettings
        Dim corePath As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings("CorePath")))
        Dim host As New Integrator With {.Specifics = New HostSpecifics(corePath & IO.Path.DirectorySeparatorChar), .CorePath = corePath, .TenantCode = settings("TenantCode"), .LanguageCode = "en"}
        host.SystemUser.User = settings("User")
        host.SystemUser.Password = settings("Password")
        With host.DatabaseConnectionDetails
            .ConnectionType = 1
            .Server = settings("DbServer")
            .Catalog = settings("DbCatalog")
            .UserName = settings("DbUser")
            .Password = settings("DbPassword")
            .PasswordToPassToCore = settings("DbPassword")
        End With
        Return host
    End Function

    Public Function Main(args As String()) As Integer
        Dim host As Integrator = BuildIntegrator()
        Dim failed As Boolean
        Dim start As Integer = 0
        Do While start < args.Length
            Dim finish As Integer = Array.IndexOf(args, "+", start)
            If finish < 0 Then finish = args.Length
            Dim member As String = args(start)
            Dim callArgs As Object() = args.Skip(start + 1).Take(finish - start - 1).ToArray()
            Dim target As Object = If(GetType(Integrator).GetMember(member).Length > 0, host, host.Launcher)
            Dim kind As CallType = If(target.GetType().GetProperty(member) Is Nothing, CallType.Method, If(callArgs.Length = 0, CallType.Get, CallType.Let))
            Try
                Dim result As Object = CallByName(target, member, kind, callArgs)
                Console.WriteLine(member & " -> " & CStr(result) & If(callArgs.Length > 0, " [" & String.Join(" ", callArgs) & "]", ""))
            Catch ex As Exception
                Console.WriteLine(member & " failed: " & If(ex.InnerException, ex).Message)
                failed = True
            End Try
            start = finish + 1
        Loop
        Return If(failed, 1, 0)
    End Function

End Module
