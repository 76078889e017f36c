' Stand-in for the remote business object StudMgrBO1.SysDataSrv, which can't be had here: it runs
' Source as SQL on an SQLite database filled from Students.sql beside this assembly.
<ProgId("StudMgrBO1.SysDataSrv")> _
Public Class SysDataSrv
    ''' <summary>
    ''' Returns the rows of Source, at most MaxRecords of them (0 for all); Session and Updateble
    ''' are of no use here. A failing statement's error goes back to the caller.
    ''' </summary>
    Public Function GetRecordsetEx(ByVal Session As String, ByVal Source As String, ByVal MaxRecords As Object, ByVal Updateble As Boolean) As DataTable
        Dim Script As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(SysDataSrv).Assembly.CodeBase).LocalPath), "Students.sql")
        Using Connection As New SqliteConnection("Data Source=:memory:")
            Connection.Open()
            Using Fill As New SqliteCommand(IO.File.ReadAllText(Script), Connection)
                Fill.ExecuteNonQuery()
            End Using
            Dim Table As New DataTable
            Using Adapter As New SqliteDataAdapter(Source, Connection)
                Adapter.Fill(0, CInt(MaxRecords), Table)
            End Using
            Return Table
        End Using
    End Function
End Class
