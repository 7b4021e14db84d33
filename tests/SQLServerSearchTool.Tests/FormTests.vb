Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The start through My.Application, and the links.
''' </summary>
Public Class FormTests

    Friend Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Searches nested controls too and takes the first match; a missing name throws, because
        ' index 0 of an empty array does not exist.
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub MainWindowOpensThroughMyApplication()
        Dim appType As Type = GetType(frmMain).Assembly.GetType("SQLServerSearchTool.My.MyApplication")
        Dim app As Object = Activator.CreateInstance(appType, True)
        ' Reflection is needed because MyApplication is Friend and OnCreateMainForm and MainForm
        ' are not public; this runs the same start-up step that the framework runs.
        appType.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim form As Form = appType.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
        form.Show()
        Try
            Assert.IsType(Of frmMain)(form)
            Assert.Equal("SQL Server Search Tool", form.Text)
            ' Counts only group boxes placed directly on the form, since Controls is not searched
            ' recursively.
            Assert.Equal(3, form.Controls.OfType(Of GroupBox)().Count())
            Assert.Equal(7, Find(Of ListView)(form, "lvwResult").Columns.Count)
            Assert.NotNull(Find(Of PictureBox)(form, "cmdHome").Image)
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Mono 6.8 shell-executes a URL by looking it up as a program on PATH (its xdg-open fallback
    ''' returns before it runs), so a recorder at PATH/http:/www.miromex.example stands in for the browser.
    ''' </summary>
    <Fact>
    Public Sub HomePictureHandsItsAddressToTheBrowser()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "browser" & Guid.NewGuid().ToString("N"))
        Dim recorder As String = Path.Combine(folder, "http:", "www.miromex.example")
        Dim record As String = Path.Combine(folder, "opened")
        Directory.CreateDirectory(Path.GetDirectoryName(recorder))
        ' The script writes the path it was started by, so the assertion can see which address was
        ' handed over.
        File.WriteAllText(recorder, "#!/bin/sh" & vbLf & "echo ""$0"" > '" & record & "'" & vbLf)
        Process.Start("chmod", "+x " & recorder).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", folder & ":" & Environment.GetEnvironmentVariable("PATH"))

        Using form As New frmMain()
            form.Show()
            ' PictureBox has no PerformClick, so its protected OnClick raises Click as a user's
            ' click would.
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Find(Of PictureBox)(form, "cmdHome"), {EventArgs.Empty})
        End Using
        ' The browser starts as a separate process, so the record is awaited for up to 50 × 100
        ' ms, five seconds.
        For i As Integer = 1 To 50
            If File.Exists(record) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Started through the PATH entry, the program's path is the folder, a slash and then the
        ' address itself, double slash included.
        Assert.Equal(folder & "/http://www.miromex.example", File.ReadAllText(record).Trim())
    End Sub

End Class
