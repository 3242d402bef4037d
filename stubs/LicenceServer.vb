' STAND-IN for the licence store that the Integrator's licence checks ask, which can't be had
' here. It always refuses: every feature has 0 licences.
Namespace Stubs

    Public Class LicenceServer
        Public Shared Function Licences(Feature As String) As Integer
            Return 0
        End Function
    End Class

End Namespace
