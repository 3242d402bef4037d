''' <summary>Checks made against the repository before a launch.</summary>
Public Class Assertions

    ''' <summary>Throws when the repository holds no request with this id.</summary>
    Public Shared Sub RequestAssertions(ConnectionString As String, RequestID As Long)
        Dim data As New Global.ALDATA.CData(ConnectionString)
        Dim count As Object
        Try
            count = data.ExecuteScalar("SELECT COUNT(*) FROM requests WHERE id = @p0", RequestID)
        Finally
            data.DisConnect()
        End Try
        If count = 0 Then Throw New Exception("Report request " & RequestID & " does not exist in the repository.")
    End Sub

End Class
