' Starts the reporting engine executable and its companion tools as separate processes for a host,
' after feature and licence checks on Parent.Specifics and a before-launch event that can veto the
' launch. Most launchers go through ShellBIModule. It first creates any required tables in the
' integrated database, then LaunchBICore builds one command line from the module code, user,
' scrambled password, row masks and a {name=value} variable block. The .svd repository file under
' the repository path serves two roles: it is read through a Jet OLE DB connection, and the engine
' is run once to create it when it is missing. Row masks added through AddRowMask build up on the
' instance and apply to every later engine launch. The last built command is kept so that an
' encrypted copy can be returned without launching anything.
Imports Evdavia.NET.Functions.General
Imports Evdavia.NET.WinUI.Splash
Imports System.ComponentModel
Imports ALDATA
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO
Imports Microsoft.VisualBasic
Imports Evdavia.NET.WinUI.ReportViewer
Imports System.Collections.Generic
Imports Evdavia.NET.Metabase.SQL
Imports System.Management
Imports System.Runtime.InteropServices
Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.NET.Security
Imports Evdavia.NET.Types
Imports System.Text.RegularExpressions

''' <summary>
''' Inheriting MarshalByRefObject lets a caller in another application domain use this instance
''' through a proxy instead of working on a copy.
''' </summary>
<Serializable()> Public Class Launcher
    Inherits MarshalByRefObject
    Implements Evdavia.NET.Integration.Interfaces.ILauncher


    ''' <summary>
    ''' LaunchBICore replaces every dash inside the -J variable block with this token, so a
    ''' tenant code "A-1" travels as "A[__]1" and no value dash appears in that block.
    ''' </summary>
    Private Const CMD_LINE_DASH_SUBSTITUTION As String = "[__]"
    ''' <summary>
    ''' Sent as the -APP argument to the security manager. The four-argument
    ''' LaunchSecurityManager overload swaps it for one call and then sets it back to "BICORE".
    ''' </summary>
    Private AppCode As String = "BICORE"

    ''' <summary>
    ''' The Integrator that supplies the user, tenant, language, paths, licensing, events and
    ''' connection details; nearly every member reads it, so it must be assigned before any
    ''' launch.
    ''' </summary>
    Friend Property Parent() As Integrator
        Get
            Return moParent
        End Get
        Set(ByVal value As Integrator)
            moParent = value
        End Set
    End Property
    Private moParent As Integrator


    ''' <summary>
    ''' Parallel lists: entry i of the field list and entry i of the condition list form one
    ''' mask. AddRowMask appends to both together, which keeps their counts equal for the
    ''' indexed read in RowMaskString.
    ''' </summary>
    Private marrRowMaskField As New ArrayList
    Private marrRowMaskCondition As New ArrayList
   

#Region " Public Methods "

    ''' <summary>
    ''' Allowed when any one of three holds: at least one report manager licence, a trial period
    ''' above zero days, or the built-in licensing mode. For example, zero licences with a
    ''' 30-day trial still launches. A vetoed launch returns 0, the Integer default, and so does
    ''' a cancelled launch; otherwise the engine's process id is returned.
    ''' </summary>
    Public Function LaunchReportManager() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchReportManager

        If Parent.ReportManagerLicenses() > 0 _
                Or Parent.Specifics.Licensing.TrialMechanismDays > 0 _
                Or (Parent.Specifics.Licensing.UsesEvdaviaLicensing) Then

            ' Any answer other than Continue from the host's event leaves through Exit
            ' Function, so the caller receives 0 and no process is started.
            If Parent.Specifics.AppEvents.BeforeReportManagerLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function
            ' Returns as soon as the process starts. Assertions are on, so a missing
            ' SystemUser.User throws before launch.
            Return ShellBIModule("RMNG", False, True)

        Else

            Throw New Exception(Parent.Specifics.WhiteLabelling.ReportManagerAlias & " not licensed")
        End If
    End Function

    ''' <summary>
    ''' Only the admin tool licence counts here; unlike the report manager, a trial or the
    ''' built-in licensing mode does not open it.
    ''' </summary>
    Public Function LaunchAdministratorTool() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchAdministratorTool

        If Parent.AdminToolLicense() Then
            If Parent.Specifics.AppEvents.BeforeAdministratorToolLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function
            Return ShellBIModule("ADMIN", False, True)
        Else
            Throw New Exception(Parent.Specifics.WhiteLabelling.AdministratorAlias & " not licensed")
        End If

    End Function

    ''' <summary>
    ''' Gated only by the feature flag: no licence check and no before-launch event.
    ''' </summary>
    Public Function LaunchCommunity() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchCommunity
        If Parent.Specifics.FeautrueSupport.Community Then
            Return ShellBIModule("COMM", False, True)
        Else
            Throw New Exception("Community module is not supported by " & Parent.Specifics.WhiteLabelling.ProductName)
        End If
    End Function

    ''' <summary>
    ''' The feature flag is checked before the licence, so an unsupported product reports "not
    ''' supported" even when it would also be unlicensed.
    ''' </summary>
    Public Function LaunchOLAPManager() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchOLAPManager

        If Parent.Specifics.FeautrueSupport.OLAP Then
            If Parent.OLAPLicense() _
                Or Parent.Specifics.Licensing.TrialMechanismDays > 0 _
                Or (Parent.Specifics.Licensing.UsesEvdaviaLicensing) Then

                If Parent.Specifics.AppEvents.BeforeOLAPManagerLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function
                Return ShellBIModule("OLAP", False, True)

            Else
                Throw New Exception(Parent.Specifics.WhiteLabelling.OLAPManagerAlias & " not licensed")
            End If
        Else
            Throw New Exception(Parent.Specifics.WhiteLabelling.OLAPManagerAlias & " is not supported by " & Parent.Specifics.WhiteLabelling.ProductName)
        End If


    End Function

    ''' <summary>
    ''' Same order as the OLAP launcher: feature flag first, then licence, trial or built-in
    ''' licensing, then the veto event.
    ''' </summary>
    Public Function LaunchETLManager() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchETLManager

        If Parent.Specifics.FeautrueSupport.ETL Then

            If Parent.ETLLicensed()  _
                       Or Parent.Specifics.Licensing.TrialMechanismDays > 0 _
                       Or (Parent.Specifics.Licensing.UsesEvdaviaLicensing) Then
                If Parent.Specifics.AppEvents.BeforeOLAPManagerLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function
                Return ShellBIModule("ETL", False, True)
            Else
                Throw New Exception(Parent.Specifics.WhiteLabelling.ETLManagerAlias & " not licensed")
            End If

        Else
            Throw New Exception(Parent.Specifics.WhiteLabelling.ETLManagerAlias & " is not supported by " & Parent.Specifics.WhiteLabelling.ProductName)

        End If
    End Function

    ''' <summary>
    ''' The report picker runs in this process, and only a chosen report goes out to the engine.
    ''' Metadata and integrated tables are prepared first because the viewer reads them;
    ''' ShellBIModule prepares the tables again before the engine starts.
    ''' </summary>
    Public Function LaunchViewer() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchViewer

        EnsureMetaDataExists()
        CreateRequiredIntegratedEntities()

        If Parent.Specifics.AppEvents.BeforeReportViewerLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function


        Dim oWin As New Evdavia.NET.WinUI.ReportViewer
        With oWin
            .CultureCode = Parent.LanguageCode
            .TenantCode = Parent.TenantCode
            .SystemUser = Parent.SystemUser.User
            .ConnectionString = _ConnectionString
            ' A string compared as greater than "" is any non-empty string, so this is True
            ' once at least one row mask has been added.
            .RowMaskingApplied = RowMaskString > ""
        End With
        ' Show blocks until the dialog closes. An id of 0 or less means nothing was picked,
        ' and the function then returns 0.
        Dim ReportID As Long = oWin.Show()
        oWin = Nothing

        If ReportID > 0 Then
            Return ShellBIModule("-R" & ReportID, False, True)
        End If


    End Function

    ''' <summary>
    ''' With the built-in licensing mode, "SERIALISE" runs elevated through plelevate; otherwise
    ''' "LICMAN" runs normally. Assertions are off in both cases, so no user needs to be set.
    ''' </summary>
    Public Function LaunchLicenseManager() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchLicenseManager

        If Parent.Specifics.AppEvents.BeforeLicenseManagerLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function
        If Parent.Specifics.Licensing.UsesEvdaviaLicensing Then
            Return ShellBIModule("SERIALISE", False, False, False, False, True)
        Else
            Return ShellBIModule("LICMAN", False, False)
        End If
    End Function

    ''' <summary>
    ''' The module code is the switch plus the id, so report 42 becomes "-R42"; the dash stays
    ''' because the module code is outside the substituted -J block.
    ''' </summary>
    Public Function LaunchReport(ReportID As Long) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchReport
        Return ShellBIModule("-R" & ReportID.ToString, False, True)
    End Function

    ''' <summary>
    ''' Same as LaunchReport but with "-RU", so report 42 becomes "-RU42".
    ''' </summary>
    Public Function LaunchReportUnattended(ReportID As Long) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchReportUnattended
        Return ShellBIModule("-RU" & ReportID.ToString, False, True)
    End Function

#End Region

#Region " Friend Methods "

    Private ReadOnly Property GetEngineEXE() As String
        Get
            Return "BICore.exe"
        End Get
    End Property

    ''' <summary>
    ''' The trailing backslash lets callers append relative names directly; for example,
    ''' CorePath "C:\BI" gives "C:\BI\".
    ''' </summary>
    Private ReadOnly Property GetEngineEXEPath() As String
        Get
            Return Parent.CorePath & "\"
        End Get
    End Property


    ''' <summary>
    ''' For example, "C:\BI\BICore.exe" when CorePath is "C:\BI".
    ''' </summary>
    Private ReadOnly Property GetEngineEXEWithPath() As String
        Get
            Return GetEngineEXEPath() & GetEngineEXE
        End Get
    End Property

    ''' <summary>
    ''' The elevation helper is expected beside the engine; ShellProcessElevated starts it with
    ''' the real target as its first argument.
    ''' </summary>
    Private ReadOnly Property GetPLELEVATEEXEWithPath() As String
        Get
            Return GetEngineEXEPath() & "plelevate.exe"
        End Get
    End Property

    Private Function BuildSessionVariableCommandLine() As String
        If Parent.Specifics.FeautrueSupport.Tenanting Then
            BuildSessionVariableCommandLine = "-J{@TENANTCODE@={TENANT_CODE}} ".Replace("{TENANT_CODE}", Parent.TenantCode)
        Else
            BuildSessionVariableCommandLine = ""
        End If
    End Function

    Private Const ENGINE_EXE As String = "BICore"

    ''' <summary>
    ''' The SVD could be non existent at this stage... if this is the first go, yo!
    ''' </summary>
    ''' <param name="ModuleCode">this is the "Argument" from the original IL Installer</param>
    ''' <param name="EnforceLaunchAssertions">throw if any errors</param>
    Private Function ShellBIModule(ModuleCode As String _
            , WaitUntilComplete As Boolean _
            , EnforceLaunchAssertions As Boolean _
            , Optional ShowCommand As Boolean = False _
            , Optional DontLaunchJustGetCommand As Boolean = False _
            , Optional ElevateProcessToAdmin As Boolean = False) As Long

        ' Tables are checked before every engine start, so the engine finds them whichever
        ' launcher ran first; failures surface as a wrapped exception naming the table.
        CreateRequiredIntegratedEntities()

        Return LaunchBICore(ModuleCode, WaitUntilComplete, EnforceLaunchAssertions, ShowCommand, DontLaunchJustGetCommand, ElevateProcessToAdmin)

    End Function


    ''' <summary>
    ''' Builds the arguments in a fixed order: module code, -I user, -E scrambled password, -9
    ''' row masks, then -J variables. For example, " -R42 -Ijo -E… -9{ROWMASK:t.f}{&gt;1}
    ''' -J{TENANT_CODE=T1}{DBTYPE=2}{_privateDBSERVER=…}…". Returns the started process id, or 0
    ''' when cancelled, elevation is declined or nothing is launched.
    ''' </summary>
    Private Function LaunchBICore(ModuleCode As String _
              , WaitUntilComplete As Boolean _
              , EnforceLaunchAssertions As Boolean _
              , Optional ShowCommand As Boolean = False _
              , Optional DontLaunchJustGetCommand As Boolean = False _
              , Optional ElevateProcessToAdmin As Boolean = False) As Long
        ' Stays 0 unless a process object actually comes back, which is what the callers
        ' return on every no-launch path.
        Dim lngProcessID As Integer
        Dim blnUserCancelled As Boolean
        Dim strArgs As String = ""

        strArgs &= " " & ModuleCode

        ' A blank user is only an error when assertions are enforced; otherwise the engine is
        ' started without -I or -E.
        If Parent.SystemUser.User > "" Then
            strArgs &= " -I" & Parent.SystemUser.User
            If Parent.SystemUser.Password > "" Then
                ' The login password is passed only after StringScrambler.Scramble with a
                ' fixed key, never as typed, on the -E switch.
                strArgs &= " -E" & StringScrambler.Scramble(Parent.SystemUser.Password, "SCRAMBLE_KEY_PLACEHOLDER", False)
            End If
        Else
            If EnforceLaunchAssertions Then Throw New Exception("Property [Integrator.SystemUser.User] must be set to before launching the application.")
        End If

        ' Read once because the property rebuilds the string from the lists on every access.
        Dim strRowmaskCommand As String = RowMaskString
        If strRowmaskCommand > "" Then strArgs &= " -9" & strRowmaskCommand

        ' A connection type of 0 or less leaves DBTYPE out of the variable block entirely.
        Dim lngDBType As Long = Parent.DatabaseConnectionDetails.ConnectionType

        Dim strJustPassedVars As String = ""
        If Parent.TenantCode > "" Then strJustPassedVars &= "{TENANT_CODE=" & Parent.TenantCode & "}"
        If Parent.RepositoryCode > "" Then strJustPassedVars &= "{REPOSCODE=" & Parent.RepositoryCode & "}"
        If lngDBType > 0 Then strJustPassedVars &= "{DBTYPE=" & lngDBType & "}"
        ' A missing login password asks the engine to fetch one, through
        ' _privatePSWDAUTOGET=1, unless NoPasswordAutoGet has been set to True.
        If Parent.SystemUser.Password = "" And Not mblnNoPasswordAutoGet Then strJustPassedVars &= "{_privatePSWDAUTOGET=1}"

        ' These four are appended even when empty, for example "{_privateDBSERVER=}". The
        ' password here is PasswordToPassToCore, whereas IntegratedDatabaseConnectionString
        ' uses Password.
        strJustPassedVars &= "{_privateDBSERVER=" & Parent.DatabaseConnectionDetails.Server & "}" _
                            & "{_privateDBCATALOG=" & Parent.DatabaseConnectionDetails.Catalog & "}" _
                            & "{_privateDBUSER=" & Parent.DatabaseConnectionDetails.UserName & "}" _
                            & "{_privateDBPASSWORD=" & Parent.DatabaseConnectionDetails.PasswordToPassToCore & "}"


        If Parent.LanguageCode > "" Then
            strJustPassedVars &= "{_publicLANGCODE=" & Parent.LanguageCode & "}"
        End If
        'globalvariables for scheduled triggers

        If Not Parent.SessionVariables Is Nothing Then
            Dim oVar As SessionVariable
            ' Each variable becomes {_publicName=Value} or {_privateName=Value} according to
            ' VisibleAsSystemVariable, in the order the dictionary enumerates its values.
            For Each oVar In Parent.SessionVariables.Values

                If oVar.VisibleAsSystemVariable Then
                    strJustPassedVars &= "{_public" & oVar.Name & "=" & oVar.Value & "}"
                Else
                    strJustPassedVars &= "{_private" & oVar.Name & "=" & oVar.Value & "}"
                End If
            Next

        End If


        ' Applies to the whole variable block, including server names, passwords and tenant
        ' codes. Dashes in the module code, user, -E and -9 parts are left alone.
        strJustPassedVars = Replace(strJustPassedVars, "-", CMD_LINE_DASH_SUBSTITUTION)

        ' The -J switch is added only after substitution, so its own dash survives.
        strJustPassedVars = " -J" & strJustPassedVars

        strArgs &= strJustPassedVars

        'show input box
        Dim strExecutable As String = GetEngineEXEWithPath
        ' In debug mode, or when ShowCommand is set, the arguments appear in an input box.
        ' Clearing it cancels the launch and returns 0, and any edited text is not used.
        If Parent.DebugSettings.ShellDebugMode Or ShowCommand Then
            If InputBox(strArgs, strExecutable & " " & strArgs, strArgs) = "" Then blnUserCancelled = True
        End If

        If Not blnUserCancelled = True Then
            ' Checked before the command is recorded, so even a command-only request throws
            ' when the engine file is absent.
            If Not File.Exists(strExecutable) Then
                Throw New Exception(strExecutable & " cannot be found. Please make sure it is installed on this workstation.")
            End If


            ' Recorded before the launch decision, which lets the command-only path reuse it.
            ' The delimiter token separates the executable from the arguments.
            mstrLastLaunchCommand = strExecutable & "<D3L!M!T3R>" & strArgs

            If Not DontLaunchJustGetCommand Then
                Dim objProcess As Process
                ' The elevated route may return Nothing, in which case the id stays 0 and
                ' there is nothing to wait for.
                If ElevateProcessToAdmin Then
                    objProcess = ShellProcessElevated(strExecutable, strArgs)
                Else
                    objProcess = Process.Start(strExecutable, strArgs)
                End If

                If objProcess IsNot Nothing Then
                    lngProcessID = objProcess.Id
                    ' Polls once a second until exit and blocks the calling thread; on the
                    ' elevated route it is the helper process that is watched.
                    If WaitUntilComplete Then
                        Do While Not objProcess.HasExited
                            objProcess.WaitForExit(1000)
                        Loop
                    End If
                End If

                objProcess = Nothing

            End If
            ' On the elevated route this is the id of plelevate.exe, since that is the process
            ' ShellProcessElevated starts.
            Return lngProcessID

        Else

            Return 0

        End If

    End Function

#End Region

    ''' <summary>
    ''' The field must contain a dot, as in "orders.region", or an exception is raised; the
    ''' condition is not checked. Duplicates are kept, and nothing in this class removes a mask
    ''' once added.
    ''' </summary>
    Public Sub AddRowMask(FieldName As String, Condition As String) Implements Evdavia.NET.Integration.Interfaces.ILauncher.AddRowMask
        If FieldName.Contains(".") Then
            marrRowMaskField.Add(FieldName)
            marrRowMaskCondition.Add(Condition)
        Else
            Throw New Exception(String.Format("The FieldName {0} is not in in the Row Filter Condition : {1}", FieldName, Condition))
        End If

    End Sub

    ''' <summary>
    ''' Fields "orders.region" and "orders.year" with conditions "='N'" and "&gt;2020" give
    ''' "{ROWMASK:orders.region}{='N'}{ROWMASK:orders.year}{&gt;2020}". No masks give "".
    ''' </summary>
    Private ReadOnly Property RowMaskString() As String
        Get
            If marrRowMaskField.Count > 0 Then

                Dim strRowMask As String = ""
                Dim strField, strCondition
                For lngI As Long = 0 To marrRowMaskField.Count - 1
                    strField = marrRowMaskField(lngI)
                    strCondition = marrRowMaskCondition(lngI)
                    strRowMask &= "{ROWMASK:" & strField.ToString & "}{" & strCondition.ToString & "}"
                Next

                Return strRowMask

            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' When the repository file is missing, the engine runs with "NOACTION" and is waited on,
    ''' then the file is checked again. LaunchBICore is called directly because ShellBIModule
    ''' would call CreateRequiredIntegratedEntities, which calls back here and would recurse
    ''' while the file is absent.
    ''' </summary>
    Public Sub EnsureMetaDataExists()
        If Not File.Exists(Parent.Specifics.Repository.Path & "\evdavia.svd") Then
            LaunchBICore("NOACTION", True, False)
            If Not File.Exists(Parent.Specifics.Repository.Path & "\evdavia.svd") Then
                Throw New Exception("Metadata " & Parent.Specifics.Repository.Path & "\evdavia.svd" & " could not be created")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the configured link through the shell without waiting. With no link nothing
    ''' happens, and the result is 0 in both cases.
    ''' </summary>
    Public Function LaunchDataDictionary() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchDataDictionary
        If Parent.Specifics.WhiteLabelling.DataDictionaryLink > "" Then
            Process.Start(Parent.Specifics.WhiteLabelling.DataDictionaryLink)
        End If
    End Function


    ''' <summary>
    ''' Both short overloads pass False for every flag they omit and end in the three-flag
    ''' version.
    ''' </summary>
    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchSecurityManager
        Return LaunchSecurityManager(BypassSecurityAdmiPassword, False, False)
    End Function

    Public Function LaunchSecurityManager() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchSecurityManager
        Return LaunchSecurityManager(False, False, False)
    End Function

    ''' <summary>
    ''' The requested app code applies to this one launch only; the field is set back to
    ''' "BICORE" after the inner call returns or throws.
    ''' </summary>
    Public Function LaunchSecurityManager(BypassSecurityAdmiPassword As Boolean, AllowAddUsers As Boolean, AllowChangePasswords As Boolean, AppCode As String) As Integer Implements ILauncher.LaunchSecurityManager
        Dim returnValue As Integer = 0
        Me.AppCode = AppCode
        Try
            returnValue = LaunchSecurityManager(BypassSecurityAdmiPassword, AllowAddUsers, AllowChangePasswords)
        Finally
            Me.AppCode = "BICORE"
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Order matters here. It pushes the connection strings into licensing, syncs users if the
    ''' repository already exists, lets the host veto, ensures metadata and tables, then starts
    ''' the security manager and returns its process id without waiting.
    ''' </summary>
    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean, ByVal AllowAddUsers As Boolean, AllowChangePasswords As Boolean) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchSecurityManager

        If Parent.Specifics.FeautrueSupport.SecurityManager Then
            ' Errors while handing connection strings to licensing are swallowed, so they
            ' never block the launch.
            Try
                If Not Parent.Specifics.Licensing Is Nothing Then
                    If Parent.Specifics.Licensing.UsesEvdaviaLicensing Then
                        Parent.Specifics.Licensing.RepositoryConnectionString = RepositoryConnectionString
                        Parent.Specifics.Licensing.IntegratedDBConnectionString = IntegratedDatabaseConnectionString
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Users are synced only when the repository file already exists, which is before
            ' EnsureMetaDataExists could create it.
            If File.Exists(Parent.Specifics.Repository.Path & "\evdavia.svd") Then
                Dim users() As String = Parent.Specifics.Licensing.SystemUserList()
                If Not users Is Nothing Then Parent.SyncUsers(users, Nothing, "", Parent.TenantCode)
            End If

            If Parent.Specifics.AppEvents.BeforeSecurityManagerLaunch(False, _ConnectionString, IntegratedDatabaseConnectionString) <> Interfaces.ContinuationAction.Continue Then Exit Function

            EnsureMetaDataExists()
            'before launching create the integrated entities
            CreateRequiredIntegratedEntities()

            ' Each argument is wrapped in quotes so paths with spaces stay whole, for example
            ' "-REPOS=C:\Repo\x.svd" "-APP=BICORE" "-TENANTCODE=T1".
            Dim strArgs As String = """-REPOS=" & Parent.Specifics.Repository.Path & "\evdavia.svd"""

            strArgs &= " ""-APP=" & AppCode & """"


            If Parent.TenantCode > "" Then strArgs &= " ""-TENANTCODE=" & Parent.TenantCode & """"
            If Parent.LanguageCode > "" Then strArgs &= " ""-CULTURE=" & Parent.LanguageCode & """"


            If BypassSecurityAdmiPassword Then strArgs &= " ""-BYPASSLOGON=1"""
            If AllowAddUsers Then strArgs &= " ""-ADDUSERS=1"""
            If AllowChangePasswords Then strArgs &= " ""-CHNGPSWD=1"""

            If mstrOverrideSecurityManagerTitle.Length > 0 Then strArgs &= " ""-TITLE=" & mstrOverrideSecurityManagerTitle & """"

            ' The security manager is expected in an SM subfolder under the core path.
            Dim strExecutable As String = GetEngineEXEPath & "SM\ALSecurityManager.exe"

            If File.Exists(strExecutable) Then

                Dim objProcess As Process
                objProcess = Process.Start(strExecutable, strArgs)

                Dim retVal As Integer = objProcess.Id

                objProcess = Nothing

                Return retVal

            Else
                Throw New Exception(strExecutable & " cannot be found. Please make sure it is installed.")
            End If

        Else

            Throw New Exception("Security Manager is not supported by " & Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function


    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean, ByVal AllowAddUsers As Boolean) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchSecurityManager
        Return LaunchSecurityManager(BypassSecurityAdmiPassword, AllowAddUsers, False)
    End Function

    ''' <summary>
    ''' Requires tenanting support and passes the repository file path as the only argument; the
    ''' process id is returned without waiting.
    ''' </summary>
    Public Function LaunchTenantViewer() As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchTenantViewer

        If Parent.Specifics.FeautrueSupport.Tenanting Then
            Dim strArgs As String = Parent.Specifics.Repository.Path & "\evdavia.svd"
            Dim strExecutable As String = GetEngineEXEPath() & "\TV\ALTenantViewer.exe"

            If File.Exists(strExecutable) Then
                Dim objProcess As Process
                objProcess = Process.Start(strExecutable, strArgs)

                Dim retVal As Integer = objProcess.Id

                objProcess = Nothing

                Return retVal
            Else
                Throw New Exception(strExecutable & " cannot be found. Please make sure it is installed.")

            End If

        Else

            Throw New Exception("Tenanting is not supported by " & Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function


    ''' <summary>
    ''' Jet OLE DB connection to the repository file, with the password token filled in. It is
    ''' shared by the launch events, request assertions, IsSecurityOn and
    ''' IntegratedDatabaseConnectionString.
    ''' </summary>
    Private Function _ConnectionString() As String
        Dim strConnectString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Parent.Specifics.Repository.Path & "\evdavia.svd;Jet OLEDB:Database Password=@@SVD_PASSWORD@@;"
        strConnectString = strConnectString.Replace("@@SVD_PASSWORD@@", "SVD_PASSWORD_PLACEHOLDER")

        Return strConnectString
    End Function

    Public ReadOnly Property RepositoryConnectionString() As String Implements Evdavia.NET.Integration.Interfaces.ILauncher.RepositoryConnectionString
        Get
            Return _ConnectionString()
        End Get
    End Property


    ''' <summary>
    ''' Language code "en" gives module code "DUMPRESen"; the call does not wait and enforces no
    ''' user.
    ''' </summary>
    Friend Sub DumpResources(LangCode As String)
        ShellBIModule("DUMPRES" & LangCode, False, False)
    End Sub

    ''' <summary>
    ''' Runs the engine with "KILLTIMEBOMB", without waiting and without requiring a user.
    ''' </summary>
    Public Sub ResetTrial() Implements Evdavia.NET.Integration.Interfaces.ILauncher.ResetTrial
        ShellBIModule("KILLTIMEBOMB", False, False)
    End Sub

    ''' <summary>
    ''' Checks the licence and then validates the request against the repository before
    ''' launching. ShowCommand is True, so the command input box always appears and clearing it
    ''' cancels.
    ''' </summary>
    Public Function LaunchReportRequest(RequestID As Long) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchReportRequest
        If Not Parent.Specifics.Licensing.RequestServerLicensed Then Throw New Exception("Request Server is not licensed")
        Assertions.RequestAssertions(_ConnectionString, RequestID)
        Return ShellBIModule("-RQ" & RequestID.ToString, False, True, True)
    End Function

    ''' <summary>
    ''' Same checks as LaunchReportRequest, but the input box shows only in debug mode.
    ''' </summary>
    Public Function LaunchReportRequestUnattended(RequestID As Long) As Integer Implements Evdavia.NET.Integration.Interfaces.ILauncher.LaunchReportRequestUnattended
        If Not Parent.Specifics.Licensing.RequestServerLicensed Then Throw New Exception("Request Server is not licensed")
        Assertions.RequestAssertions(_ConnectionString, RequestID)
        Return ShellBIModule("-RQU" & RequestID.ToString, False, True)
    End Function

    ''' <summary>
    ''' Builds the unattended request command without starting it and returns it encrypted
    ''' with Blowfish. There is no licence check here. If the debug input box is cleared, no
    ''' command is recorded and the result is empty.
    ''' </summary>
    Public Function GetCommandEncrypted_LaunchReportRequestUnattended(RequestID As Long) As String Implements Evdavia.NET.Integration.Interfaces.ILauncher.GetCommandEncrypted_LaunchReportRequestUnattended
        Assertions.RequestAssertions(_ConnectionString, RequestID)
        mstrLastLaunchCommand = ""
        ShellBIModule("-RQU" & RequestID.ToString, False, True, False, True)
        If mstrLastLaunchCommand = "" Then Return ""
        Dim oBlowfish As New clsBlowfish
        Return oBlowfish.EncryptString(mstrLastLaunchCommand, COMMAND_ENCRYPT_KEY, False, 10)

    End Function

    ' ''' <summary>
    ' ''' This is to hanlde the integrated database creation... 
    ' ''' 
    ' ''' </summary>
    ' ''' <remarks></remarks>
    Private Sub CreateRequiredIntegratedEntities()
        ' Declared outside the loop so the wrapped error can name the table that was being
        ' processed.
        Dim strEntityName As String = ""
        Try
            ' Only when the host marks entities as required: it ensures metadata, resolves the
            ' integrated connection, then runs each entity's creation script when its table is
            ' missing.
            If Not Parent.Specifics.FeautrueSupport.RequireIntegratedEntities Is Nothing Then
                Dim RequiredEntities As IRequireEntites = Parent.Specifics.FeautrueSupport.RequireIntegratedEntities
                If RequiredEntities.Required Then
                    EnsureMetaDataExists()
                    Dim strConnectionString As String = IntegratedDatabaseConnectionString
                    Dim oEntities As Dictionary(Of String, IEntitySpecifier) = RequiredEntities.EntityDefinitions
                    If Not oEntities Is Nothing Then
                        Dim oEntity As IEntitySpecifier
                        For Each oEntity In oEntities.Values
                            strEntityName = oEntity.Name
                            If Not DoesIntegratedDBTableExist(strEntityName, strConnectionString) Then
                                ExecuteScriptAgainstIntegratedDB(oEntity.CreationScript, strConnectionString)
                            End If
                        Next
                    End If

                End If
            End If
        Catch ex As Exception
            ' Any failure is rethrown with the resource text formatted as {0} entity name and
            ' {1} original message. Regex.Unescape turns escape sequences in the resource into
            ' real characters, and the name is empty if the failure came before the loop.
            Throw New Exception(String.Format(Regex.Unescape(My.Resources.ExceptionCreatingDBEntities), strEntityName, ex.Message))
        End Try

    End Sub
    ''' <summary>
    ''' Looks up the connection template for the connection type in the repository and fills its
    ''' placeholders. For example, "Server=%SERVER%;Database=%CAT%" with server "sql1" and
    ''' catalog "Sales" becomes "Server=sql1;Database=Sales". The result is empty when the
    ''' repository file is missing or no template row exists.
    ''' </summary>
    Public ReadOnly Property IntegratedDatabaseConnectionString() As String Implements Evdavia.NET.Integration.Interfaces.ILauncher.IntegratedDatabaseConnectionString
        Get
            Dim aldata As CData
            Dim result As String = ""
            If File.Exists(Parent.Specifics.Repository.Path & "\evdavia.svd") Then
                aldata = New CData(_ConnectionString)
                Try
                    result = aldata.ExecuteScalar("SELECT format FROM connection_type WHERE id = " & Parent.DatabaseConnectionDetails.ConnectionType.ToString)
                Finally
                    aldata.DisConnect()
                End Try
                aldata = Nothing
                If result > "" Then
                    result = result.Replace("%SERVER%", Parent.DatabaseConnectionDetails.Server)
                    result = result.Replace("%CAT%", Parent.DatabaseConnectionDetails.Catalog)
                    result = result.Replace("%UID%", Parent.DatabaseConnectionDetails.UserName)
                    result = result.Replace("%PWD%", Parent.DatabaseConnectionDetails.Password)
                End If
            End If

            Return result

        End Get

    End Property

    ''' <summary>
    ''' EnsureMetaDataExists runs outside the Try, so its exception reaches the caller.
    ''' Connection failures instead return False and put the message in ConnectErrorMessage.
    ''' </summary>
    Public Function TestIntegratedDatabaseConnect(ByRef ConnectErrorMessage As String) As Boolean Implements Evdavia.NET.Integration.Interfaces.ILauncher.TestIntegratedDatabaseConnect
        EnsureMetaDataExists()
        Try
            If Parent.DatabaseConnectionDetails Is Nothing Then Throw New Exception("Integrator.DatabaseConnectionDetails not set")
            Dim aldata As New ALDATA.CData(IntegratedDatabaseConnectionString)
            With aldata.Connection
                .Open()
                If .State <> ConnectionState.Closed Then .Close()
            End With
            aldata = Nothing
            Return True
        Catch ex As Exception
            ConnectErrorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the repository exists, then leaves the decision to the host's
    ''' ValidateConnectDetails event.
    ''' </summary>
    Public Function ValidateConnectDetails(Server As String, Catalog As String, User As String, Password As String) As ContinuationAction Implements Evdavia.NET.Integration.Interfaces.ILauncher.ValidateConnectDetails
        EnsureMetaDataExists()
        Return Parent.Specifics.AppEvents.ValidateConnectDetails(Server, Catalog, User, Password)
    End Function



    ''' <summary>
    ''' Opens a separate CData for each check, so CreateRequiredIntegratedEntities makes one
    ''' connection per entity.
    ''' </summary>
    Private Function DoesIntegratedDBTableExist(TableName As String, ConnectionString As String) As Boolean
        Dim Data As New CData(ConnectionString)
        DoesIntegratedDBTableExist = Data.TableExists(TableName)

        Data.DisConnect()
        Data = Nothing

    End Function


    ''' <summary>
    ''' MAX(ABS(...)) makes any non-zero security_on row in master count as on, so values such
    ''' as -1 or 1 both give True. A Nothing result gives False.
    ''' </summary>
    Friend ReadOnly Property IsSecurityOn As Boolean
        Get
            Dim aldata As CData
            Dim res As Object = Nothing
            Dim result As Boolean
            aldata = New CData(_ConnectionString)
            Try
                res = aldata.ExecuteScalar("SELECT MAX(ABS(security_on)) FROM master;")
            Finally
                aldata.DisConnect()
            End Try
            If res Is Nothing Then
                result = False
            Else
                result = res > 0
            End If

            aldata = Nothing
            Return result
        End Get

    End Property

    ''' <summary>
    ''' The whole script runs through ExecTransaction on its own connection, which is
    ''' disconnected afterwards, even when the script fails.
    ''' </summary>
    Private Function ExecuteScriptAgainstIntegratedDB(SQL As String, ConnectionString As String) As Boolean
        Dim Data As New CData(ConnectionString)
        Try
            Data.ExecTransaction(SQL)
        Finally
            Data.DisConnect()
        End Try
        Data = Nothing

    End Function

    ''' <summary>
    ''' Starts plelevate with the quoted target path followed by the arguments, for example
    ''' plelevate.exe "C:\BI\BICore.exe" SERIALISE…. Native error 1223 gives Nothing instead of
    ''' an exception; every other error is rethrown.
    ''' </summary>
    Public Function ShellProcessElevated(strEXEPath As String, strCmd As String) As Process
        Dim sExe As String = GetPLELEVATEEXEWithPath()
        Dim oStartInfo As New System.Diagnostics.ProcessStartInfo(sExe, """" & strEXEPath & """" & " " & strCmd)
        Try
            Return Process.Start(oStartInfo)
        Catch ex As System.ComponentModel.Win32Exception
            If ex.NativeErrorCode = 1223 Then
                Return Nothing
            Else
                Throw ex
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

  
    ''' <summary>
    ''' Overwritten by every LaunchBICore call that gets past the executable check, whether or
    ''' not a process is started.
    ''' </summary>
    Private mstrLastLaunchCommand As String
    Private Const COMMAND_ENCRYPT_KEY As String = "COMMAND_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Write-only. Setting it True stops LaunchBICore from adding the password auto-fetch flag
    ''' when no login password is given.
    ''' </summary>
    Public WriteOnly Property NoPasswordAutoGet As Boolean
        Set(value As Boolean)
            mblnNoPasswordAutoGet = value
        End Set
    End Property
    Private mblnNoPasswordAutoGet As Boolean = False

    ''' <summary>
    ''' A non-empty value is passed to the security manager as -TITLE; the default "" adds
    ''' nothing.
    ''' </summary>
    Public Property OverrideSecurityManagerTitle As String Implements ILauncher.OverrideSecurityManagerTitle
        Get
            Return mstrOverrideSecurityManagerTitle
        End Get
        Set(ByVal Value As String)
            mstrOverrideSecurityManagerTitle = Value
        End Set
    End Property
    Private mstrOverrideSecurityManagerTitle As String = ""


End Class
