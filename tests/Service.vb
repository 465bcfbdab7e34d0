<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Reaches the served app (start.sh) and its database.
Module Service
    Public Function GetPage(pathAndQuery As String) As String
        ' Paths resolve under /global/ of the locally served app. WebClient throws on an error
        ' status, which fails the calling test.
        Return New Net.WebClient().DownloadString("http://127.0.0.1:8080/global/" & pathAndQuery)
    End Function

    Public Function Post(pathAndQuery As String, body As Byte()) As Byte()
        Return New Net.WebClient().UploadData("http://127.0.0.1:8080/global/" & pathAndQuery, body)
    End Function

    Public Function Db(sql As String, ParamArray values() As Object) As DataTable
        Dim command As New MySqlConnector.MySqlCommand(sql, New MySqlConnector.MySqlConnection("Server=127.0.0.1;Database=autoprov;User ID=autoprov;Password=autoprov"))
        For i = 0 To values.Length - 1
            ' Values bind to @p0, @p1 and so on by position, matching the placeholders callers
            ' write.
            command.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Dim result As New DataTable
        ' Fill opens and closes the connection itself. For an INSERT the returned table stays
        ' empty.
        Call New MySqlConnector.MySqlDataAdapter(command).Fill(result)
        Return result
    End Function
End Module
