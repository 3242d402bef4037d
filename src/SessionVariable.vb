Namespace Global.Evdavia.NET.Types

    ''' <summary>A name and value that LaunchBICore passes to the engine in its -J block.</summary>
    Public Class SessionVariable
        Public Property Name As String
        Public Property Value As String
        Public Property VisibleAsSystemVariable As Boolean
    End Class

End Namespace
