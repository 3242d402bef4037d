' Shows a modal list of the tenant's reports and returns the chosen report's id. Show sets the
' thread's UI culture from CultureCode for the dialog's lifetime and restores it afterwards. It
' then builds the form and fills the list from ReadReports, which queries the reports table by
' TenantCode over ConnectionString. Each list item is an id and name pair, so the selection turns
' straight back into an id.
Namespace Global.Evdavia.NET.WinUI

    ''' <summary>
    ''' The report picker: a modal dialog listing the tenant's reports from the repository.
    ''' Show returns the id of the chosen report, or 0 when the dialog is cancelled or closed or
    ''' nothing is selected.
    ''' </summary>
    Public Class ReportViewer

        Public Property CultureCode As String = ""
        Public Property TenantCode As String = ""
        Public Property SystemUser As String = ""
        Public Property RowMaskingApplied As Boolean
        Public Property ConnectionString As String

        Public Function Show() As Long
            Dim previousCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
            ' An empty CultureCode keeps the current culture. The Finally below restores the saved
            ' culture even when the dialog or the query throws.
            If CultureCode > "" Then Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(CultureCode)
            Try
                Using form As New Form With {.Text = "Reports", .Width = 400, .Height = 300, .StartPosition = FormStartPosition.CenterScreen}
                    ' Items are KeyValuePair objects: the list shows their Value, which is the
                    ' name, and Key holds the id.
                    Dim list As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "Value", .ValueMember = "Key"}
                    For Each report In ReadReports()
                        list.Items.Add(report)
                    Next
                    Dim info As New Label With {.Dock = DockStyle.Top, .Text = "User: " & SystemUser & If(RowMaskingApplied, "  (row masking applied)", "")}
                    Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
                    Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
                    Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
                    buttons.Controls.AddRange(New Control() {ok, cancel})
                    ' The list goes first so that it docks last and fills the space left by the
                    ' top label and the bottom button panel.
                    form.Controls.AddRange(New Control() {list, info, buttons})
                    form.AcceptButton = ok
                    form.CancelButton = cancel
                    ' OK with no selection also gives 0.
                    If form.ShowDialog() = DialogResult.OK AndAlso list.SelectedItem IsNot Nothing Then
                        Return CType(list.SelectedItem, KeyValuePair(Of Long, String)).Key
                    End If
                    Return 0
                End Using
            Finally
                Threading.Thread.CurrentThread.CurrentUICulture = previousCulture
            End Try
        End Function

        Private Function ReadReports() As List(Of KeyValuePair(Of Long, String))
            Dim reports As New List(Of KeyValuePair(Of Long, String))
            Dim data As New Global.ALDATA.CData(ConnectionString)
            ' CData does not open its connection on creation, so it is opened here before a
            ' command is made.
            data.Connection.Open()
            Try
                Using command As Common.DbCommand = data.Connection.CreateCommand()
                    command.CommandText = "SELECT id, name FROM reports WHERE tenant_code = @p0 ORDER BY id"
                    Dim parameter As Common.DbParameter = command.CreateParameter()
                    parameter.ParameterName = "@p0"
                    ' Concatenating with an empty string turns a Nothing TenantCode into an empty
                    ' one.
                    parameter.Value = TenantCode & ""
                    command.Parameters.Add(parameter)
                    Using reader As Common.DbDataReader = command.ExecuteReader()
                        While reader.Read()
                            ' Column 0 must read as a 64-bit integer and column 1 as a non-null
                            ' string, or the reader throws.
                            reports.Add(New KeyValuePair(Of Long, String)(reader.GetInt64(0), reader.GetString(1)))
                        End While
                    End Using
                End Using
            Finally
                data.DisConnect()
            End Try
            Return reports
        End Function

    End Class

End Namespace
