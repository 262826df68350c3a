' Stand-in for the back office's library BackOfficeClass, which is not to be had:
' only the member that ReportClass uses, reading the Property table of src/schema.sql.
Namespace BackOfficeClass.Configuration
    Public Class CPreferences
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal cnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Dim adapter As New MySqlDataAdapter("SELECT * FROM Property WHERE PropertyID=@PropertyID", cnn)
            adapter.SelectCommand.Parameters.AddWithValue("@PropertyID", PropertyID)
            adapter.Fill(dt)
            Return dt
        End Function
    End Class
End Namespace
