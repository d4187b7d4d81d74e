''' <summary>
''' The project's .NET (SQL CLR) stored procedure. SQL Server loads this library; ClrReader.sql registers it.
''' </summary>
Public Class StoredProcedures
    <SqlProcedure()> _
    Public Shared Sub ClrReader(ByVal count As Integer)
        ' The server's in-process connection: the reads make no client round trips.
        Using cn As New SqlConnection("context connection=true")
            cn.Open()
            ReadEmployee(cn, count)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the employee row count times on the open connection, each pass a new command and reader
    ''' as the client's SQL test does. A count of 0 or less reads nothing.
    ''' </summary>
    Public Shared Sub ReadEmployee(ByVal cn As SqlConnection, ByVal count As Integer)
        Dim sql As String = "SELECT * FROM HumanResources.Employee WHERE EmployeeID=1"
        For i As Integer = 1 To count
            Using cmd As New SqlCommand(sql, cn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    reader.Read()
                End Using
            End Using
        Next
    End Sub
End Class
