' A form that times reading the employee row with EmployeeID 1 in two ways over one shared
' connection: a client loop running the SELECT the typed number of times, or a single EXEC of
' ClrReader given that count. The connect handler opens the connection and enables both timing
' buttons only after Open succeeds. Each timing is shown as a TimeSpan string.
Imports System.Data.SqlClient

Public Class SqlServerReaderTest
    ''' <summary>
    ''' Opened once by the connect handler and reused by both timing handlers.
    ''' </summary>
    Private cn As New SqlConnection()

    Private Sub Connection_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Connection_Button.Click
        ' 接続 
        Dim builder As New SqlConnectionStringBuilder()
        builder.InitialCatalog = "AdventureWorks"
        builder.DataSource = Server_TextBox.Text.Trim()
        builder.UserID = User_TextBox.Text.Trim()
        builder.Password = Password_TextBox.Text.Trim()
        Try
            ' Setting ConnectionString on an already open connection throws, so a second connect
            ' attempt ends in the message box.
            cn.ConnectionString = builder.ConnectionString
            cn.Open()
            Sql_Button.Enabled = True
            SqlClr_Button.Enabled = True
        Catch exp As Exception
            MessageBox.Show(exp.Message, My.Application.Info.Title)
        End Try
    End Sub

    Private Sub Sql_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sql_Button.Click
        Try
            ' Non-numeric text throws and is reported below; a count of zero or less skips the
            ' loop entirely.
            Dim count As Integer = CType(Count_TextBox.Text, Integer)
            Dim sql As String = "SELECT * FROM HumanResources.Employee WHERE EmployeeID=1"
            Me.Cursor = Cursors.WaitCursor
            Dim startTime As DateTime = DateTime.Now
            For i As Integer = 1 To count
                Using cmd As New SqlCommand(sql, cn)
                    ' Each reader is disposed before the next ExecuteReader, because one
                    ' connection allows only one open reader at a time.
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        reader.Read()
                    End Using
                End Using
            Next
            Dim endTime As DateTime = DateTime.Now
            Sql_Label.Text = endTime.Subtract(startTime).ToString()
        Catch exp As Exception
            MessageBox.Show(exp.Message, My.Application.Info.Title)
        End Try
        ' Placed after the Try so the cursor is restored on errors too.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub SqlClr_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SqlClr_Button.Click
        Try
            Dim count As Integer = CType(Count_TextBox.Text, Integer)
            Me.Cursor = Cursors.WaitCursor
            Dim startTime As DateTime = DateTime.Now
            Using cmd As New SqlCommand()
                ' For a count of 500 this sends "EXEC ClrReader 500", one round trip for the whole
                ' count.
                cmd.CommandText = "EXEC ClrReader " + CStr(count)
                cmd.CommandType = CommandType.Text
                cmd.Connection = cn
                cmd.ExecuteNonQuery()
            End Using
            Dim endTime As DateTime = DateTime.Now
            dotNet_Label.Text = endTime.Subtract(startTime).ToString()
        Catch exp As Exception
            MessageBox.Show(exp.Message, My.Application.Info.Title)
        End Try
        Me.Cursor = Cursors.Default
    End Sub
End Class
