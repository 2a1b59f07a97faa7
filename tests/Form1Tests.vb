' Drives the real Form1 under Xvfb; the sign-in tests run against the SQL Server stand-in (stubs/) on fresh databases.
Public Class Form1Tests

    Dim form As Form1
    ''' <summary>
    ''' Wiped and recreated once per fixture, so each run starts from fresh database files; the
    ''' server opens &lt;catalog&gt;.db in this folder.
    ''' </summary>
    Dim folder As String = Path.Combine(Path.GetTempPath(), "signin-tests")
    Dim server As Process

    <OneTimeSetUp> Public Sub StartServer()
        Dim root = Path.Combine(TestContext.CurrentContext.TestDirectory, "../../../..")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        ' Builds the main database from the schema script and seeds one user, ali with password
        ' 1234, which the sign-in tests depend on.
        Using db As New SqliteConnection("Data Source=" & Path.Combine(folder, "LANVAVIA_Rcc.db"))
            db.Open()
            Dim cmd As New SqliteCommand(File.ReadAllText(root & "/src/LANVAVIA_Rcc.sql"), db)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "insert into Employee (Username, password) values ('ali', 1234)"
            cmd.ExecuteNonQuery()
        End Using
        server = Process.Start(New ProcessStartInfo("mono", root & "/stubs/SqlServerStub/bin/Debug/net48/SqlServerStub.exe " & folder) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, which it does only after its listener has
        ' started, so no test connects too early.
        server.StandardOutput.ReadLine()
    End Sub

    <OneTimeTearDown> Public Sub StopServer()
        server.Kill()
    End Sub

    <SetUp> Public Sub ShowForm()
        ' fusername outlives each form, so it is reset here to keep the null checks valid per
        ' test.
        fusername = Nothing
        form = New Form1
        form.Show()
    End Sub

    <TearDown> Public Sub CloseForms()
        ' Copied to a list first, because closing a form removes it from OpenForms during the
        ' loop.
        For Each open In Application.OpenForms.Cast(Of Form).ToList()
            open.Close()
        Next
    End Sub

    Function Find(ByVal name As String) As Object
        ' Searches child controls at any depth and takes the first match; an unknown name throws.
        Return form.Controls.Find(name, True)(0)
    End Function

    ' Types the user name and password, clicks the sign-in button and returns the message box's title and text (Nothing if none).
    Function SignIn(ByVal user As String, ByVal password As String) As String()
        Find("bottUser").Text = user
        Find("bottpass").Text = password
        Dim box As String() = Nothing
        ' PerformClick does not return while a modal message box is open, but this timer still
        ' ticks in the box's message loop, so it reads the title and private msgbox_text field and
        ' closes the box; with no box, box stays Nothing.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each open In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       box = {open.Text, open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(open)}
                                       open.Close()
                                   Next
                               End Sub
        timer.Start()
        Find("OK").PerformClick()
        timer.Stop()
        Return box
    End Function

    <Test> Public Sub SignInButtonFollowsPassword()
        Find("bottpass").Text = "1"
        Assert.IsTrue(Find("OK").Enabled)
        Find("bottpass").Text = ""
        Assert.IsFalse(Find("OK").Enabled)
    End Sub

    <Test> Public Sub ServerChoiceTogglesServerBoxes()
        Dim boxes = {"TxtServerIPAddess", "TextBox2", "TextBox3"}
        Find("RdoServerComputer").Checked = True
        Assert.IsTrue(boxes.All(Function(name) Find(name).Enabled))
        Find("RdoLocalComputer").Checked = True
        Assert.IsTrue(boxes.All(Function(name) Not Find(name).Enabled))
    End Sub

    <Test> Public Sub ExitEndsTheProgram()
        Find("ExitOK").PerformClick()
        Assert.IsTrue(form.IsDisposed)
        Assert.AreEqual(0, Application.OpenForms.Count)
        Application.DoEvents()
    End Sub

    <Test> Public Sub EmptyUserNameIsRequired()
        Dim box = SignIn("", "1234")
        Assert.AreEqual("حقل إجباري", box(0))
        Assert.IsNull(fusername)
    End Sub

    <Test> Public Sub KnownUserSignsIn()
        ' Nothing here means no message box appeared during the click.
        Assert.IsNull(SignIn("ali", "1234"))
        Assert.AreEqual("ali", fusername)
        Assert.IsTrue(Application.OpenForms.Cast(Of Form).Any(Function(f) TypeOf f Is Formmenu AndAlso f.Visible))
        Assert.IsFalse(form.Visible)
    End Sub

    <Test> Public Sub WrongPasswordIsRefused()
        Dim box = SignIn("ali", "99")
        Assert.AreEqual("دخول", box(0))
        Assert.IsNull(fusername)
        ' A password that only begins with the stored one must also be refused with a message box.
        Assert.IsNotNull(SignIn("ali", "1234abc"))
        Assert.IsNull(fusername)
    End Sub

    <Test> Public Sub MissingTableShowsServerMessage()
        ' Points the form's connection at the Empty catalog, which the server opens as a new
        ' SQLite file with no tables, so SQLite's error is what the box should show.
        form.sqlconn.ConnectionString = form.sqlconn.ConnectionString.Replace("LANVAVIA_Rcc", "Empty")
        Dim box = SignIn("ali", "1234")
        StringAssert.Contains("no such table: Employee", box(1))
        Assert.IsNull(fusername)
    End Sub

End Class
