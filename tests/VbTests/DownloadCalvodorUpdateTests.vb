' Each test gets its own folder and its own update server stand-in (Python's http.server on a
' free loopback port, serving that folder).
Public Class DownloadCalvodorUpdateTests
    Implements IDisposable

    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "dcu_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly strOut As String = Path.Combine(strDir, "out", "update.bin")
    Private ReadOnly tServer As Process
    Private ReadOnly strBase As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(strDir, "out"))
        Dim abData(3 * 1024 * 1024 - 1) As Byte
        Call New Random(7).NextBytes(abData)
        File.WriteAllBytes(Path.Combine(strDir, "update.bin"), abData)
        Dim psi As New ProcessStartInfo("python3", "-u -m http.server 0 --bind 127.0.0.1 --directory """ & strDir & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        tServer = Process.Start(psi)
        strBase = "http://127.0.0.1:" & Regex.Match(tServer.StandardOutput.ReadLine(), "port (\d+)").Groups(1).Value & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tServer.Kill()
        tServer.WaitForExit()
        Environment.ExitCode = 0
        Directory.Delete(strDir, True)
    End Sub

    ' Starts the program under Mono with the given arguments and returns its exit code. It starts
    ' from the build folder (CodeBase), not from xunit's shadow copy, which lacks its config and
    ' package assemblies.
    Private Function RunExe(ParamArray astrArgs() As String) As Integer
        Dim strArgs As String = """" & New Uri(GetType(mainForm).Assembly.CodeBase).LocalPath & """"
        For Each strArg In astrArgs
            strArgs &= " """ & strArg & """"
        Next
        Using p As Process = Process.Start(New ProcessStartInfo("mono", strArgs) With {.UseShellExecute = False})
            If Not p.WaitForExit(60000) Then p.Kill()
            Return p.ExitCode
        End Using
    End Function

    ' Runs the form in this process: sets what mainForm_Load takes from the command line, starts
    ' the download and pumps messages (this thread is the UI thread) until an exit code is set.
    ' An error box is closed as a user would close it. setup may hook into the form first.
    Private Function RunForm(strName As String, Optional setup As Action(Of mainForm) = Nothing) As Integer
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Using f As New mainForm()
            For Each kv In {({"whereToSave", strOut}), ({"component", "Firmware"}), ({"url", strBase & strName}), ({"token", "Bearer T0K3N"})}
                GetType(mainForm).GetField(kv(0), flags).SetValue(f, kv(1))
            Next
            setup?.Invoke(f)
            Environment.ExitCode = 130
            Dim h = f.Handle
            CType(GetType(mainForm).GetProperty("BackgroundWorker1", flags).GetValue(f), BackgroundWorker).RunWorkerAsync()
            Dim sw = Stopwatch.StartNew()
            Do While Environment.ExitCode = 130 AndAlso sw.ElapsedMilliseconds < 60000
                Application.DoEvents()
                For i = Application.OpenForms.Count - 1 To 0 Step -1
                    Dim box As Form = Application.OpenForms(i)
                    If box.Text = "Error" Then box.Invoke(New MethodInvoker(AddressOf box.Close))
                Next
                Thread.Sleep(1)
            Loop
        End Using
        Return Environment.ExitCode
    End Function

    <Fact>
    Public Sub DownloadWritesTheFileAndExitsWithZero()
        Assert.Equal(0, RunExe(strOut, "Firmware", strBase & "update.bin", "Bearer T0K3N"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(strDir, "update.bin")), File.ReadAllBytes(strOut))
    End Sub

    <Fact>
    Public Sub TooFewArgumentsExitWithTwo()
        Assert.Equal(2, RunExe(strOut, "Firmware", strBase & "update.bin"))
        Assert.False(File.Exists(strOut))
    End Sub

    <Fact>
    Public Sub ProgressTextsShowSizeDoneShareAndSpeed()
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Using f As New mainForm()
            f.ChangeTexts(3 * 1048576, 1048576, 33, -1)
            Assert.Equal("File size: 3.00 MB", f.Controls("Label3").Text)
            Assert.Equal("Downloaded 1.00 MB of 3.00 MB (33%)", f.Controls("Label4").Text)
            Assert.Equal("Download speed: calculating...", f.Controls("Label2").Text)
            f.ChangeTexts(3 * 1048576, 2097152, 67, 2.5 * 1048576)
            Assert.Equal("Downloaded 2.00 MB of 3.00 MB (67%)", f.Controls("Label4").Text)
            Assert.Equal("Download speed: 2.50 MB/s", f.Controls("Label2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FailingRequestShowsAnErrorAndExitsWithOne()
        ' A missing file gets 404.
        Assert.Equal(1, RunForm("missing.bin"))
        Assert.False(File.Exists(strOut))
    End Sub

    <Fact>
    Public Sub CancelDeletesThePartialFileAndExitsWithOne()
        ' Cancel is clicked at a progress text once the file holds the first bytes (PerformClick
        ' does nothing on a form that is not shown, so the click is raised as the button raises it).
        Dim click = GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal(1, RunForm("update.bin", Sub(f) AddHandler f.Controls("Label4").TextChanged,
            Sub() If File.Exists(strOut) Then click.Invoke(f.Controls("btnCancel"), {EventArgs.Empty})))
        Assert.False(File.Exists(strOut))
    End Sub

End Class
