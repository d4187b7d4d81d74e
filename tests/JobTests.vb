''' <summary>
''' The form's three jobs, run through the real form against the SQL Server stand-in.
''' </summary>
Public Class JobTests
    Private Shared ReadOnly server As TdsServer = StartServer()

    Private Shared Function StartServer() As TdsServer
        ' The data file is given by a relative name, so it is looked up from the test run's
        ' current directory.
        Dim started As New TdsServer(0, "sa", "secret", "AdventureWorks.xml")
        started.Start()
        Return started
    End Function

    ''' <summary>
    ''' A shown form, connected with the stand-in's login.
    ''' </summary>
    Private Shared Function Connected(Optional ByVal password As String = "secret") As SqlServerReaderTest
        Dim form As New SqlServerReaderTest()
        form.Show()
        Find(form, "User_TextBox").Text = "sa"
        Find(form, "Password_TextBox").Text = password
        ' This is the "host,port" form that SqlClient accepts for a server name.
        Find(form, "Server_TextBox").Text = "localhost," & server.Port
        CType(Find(form, "Connection_Button"), Button).PerformClick()
        Return form
    End Function

    Private Shared Function Find(ByVal form As Form, ByVal name As String) As Control
        ' True searches nested containers too; indexing the result with (0) throws when no control
        ' has the name.
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Shared Sub AssertElapsedAfterClick(ByVal buttonName As String, ByVal labelName As String)
        Using form As SqlServerReaderTest = Connected()
            ' Five runs, so each button repeats its read five times.
            Find(form, "Count_TextBox").Text = "5"
            CType(Find(form, buttonName), Button).PerformClick()
            Dim elapsed As TimeSpan
            ' The test passes whenever the label's text parses as a TimeSpan; the elapsed value
            ' itself is not checked.
            Assert.True(TimeSpan.TryParse(Find(form, labelName).Text, elapsed))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectEnablesBothButtons()
        Using form As SqlServerReaderTest = Connected()
            Assert.True(Find(form, "Sql_Button").Enabled)
            Assert.True(Find(form, "SqlClr_Button").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' How many message boxes the action shows: they are modal, so a timer in their loop notes and closes them.
    ''' </summary>
    Private Shared Function MessagesWhile(ByVal action As Action) As Integer
        Dim messages As Integer = 0
        Dim closer As New Timer()
        ' A Windows Forms timer ticks on the UI thread, so it still fires inside a modal message
        ' box's loop.
        closer.Interval = 200
        AddHandler closer.Tick, Sub()
                                    ' The list is copied first because closing a form changes
                                    ' Application.OpenForms while it is being enumerated.
                                    For Each open As Form In New ArrayList(Application.OpenForms)
                                        If Not TypeOf open Is SqlServerReaderTest Then messages += 1 : open.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            action()
        Finally
            closer.Stop()
        End Try
        Return messages
    End Function

    <Fact>
    Public Sub WrongPasswordShowsAMessageAndLeavesButtonsDisabled()
        Dim form As SqlServerReaderTest = Nothing
        ' The form is assigned inside the lambda so the test can still dispose of it and check it
        ' after the message is counted.
        Assert.Equal(1, MessagesWhile(Sub() form = Connected("wrong")))
        Using form
            Assert.False(Find(form, "Sql_Button").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectAgainShowsAMessageAndKeepsTheConnection()
        Using form As SqlServerReaderTest = Connected()
            Assert.Equal(1, MessagesWhile(Sub() CType(Find(form, "Connection_Button"), Button).PerformClick()))
            Assert.True(Find(form, "Sql_Button").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SqlButtonShowsElapsedTime()
        AssertElapsedAfterClick("Sql_Button", "Sql_Label")
    End Sub

    <Fact>
    Public Sub DotNetStoredProcedureButtonShowsElapsedTime()
        AssertElapsedAfterClick("SqlClr_Button", "dotNet_Label")
    End Sub
End Class
