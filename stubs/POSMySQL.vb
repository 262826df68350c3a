' Stand-in for the POS's database library POSMySQL, which is not to be had:
' only the classes and members that ReportClass uses.
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Dim adapter As New MySqlDataAdapter(sql, cnn)
            adapter.Fill(dt)
            Return dt
        End Function

        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection)
            Dim cmd As New MySqlCommand(sql, cnn)
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace

Namespace POSMySQL.GlobalFunctions
    Public Class MyDateTime
    End Class

    Public Class FormatText
    End Class
End Namespace
