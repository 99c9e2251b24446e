Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

' Runs the built Updater.exe under Mono on the X display as a user does: its message boxes are read
' with Ctrl+C (the box copies its text) and xclip, and answered with xdotool.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Four folders up from the test output folder; Start and the update test build paths to the
    ''' built updater and main program from here.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Each test instance gets its own temporary folder, and Dispose deletes it recursively along
    ''' with everything the test created.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Install As String = Path.Combine(Work, "install")
    ''' <summary>
    ''' The tests expect the updater's temporary files here, under the working directory that Start
    ''' gives the process.
    ''' </summary>
    Private ReadOnly TempFolder As String = Path.Combine(Work, "C:", "GA_temp")
    ''' <summary>
    ''' Starts unset so a serving task sent a positive Content-Length keeps its connection open;
    ''' Dispose sets it to release that task.
    ''' </summary>
    Private ReadOnly Hold As New Threading.ManualResetEvent(False)
    Private Updater As Process

    Public Sub New()
        Directory.CreateDirectory(Install)
        ' The marker file shows whether the install folder was replaced (old.txt gone) or left
        ' alone (old.txt still there).
        File.WriteAllText(Path.Combine(Install, "old.txt"), "old")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Hold is released and the updater stopped before the working folder is deleted.
        Hold.Set()
        If Updater IsNot Nothing AndAlso Not Updater.HasExited Then Updater.Kill()
        Directory.Delete(Work, True)
    End Sub

    <Fact>
    Public Sub NoArgumentAsksForOneAndExits()
        ' No install-folder argument and no UPDATE_LINK variable are passed.
        Start(Nothing)
        Assert.Contains("Please insert a valid argument!", Answer("Return"))
        Assert.True(Updater.WaitForExit(20000))
        ' Stopping at the argument check must not create the temporary folder.
        Assert.False(Directory.Exists(Path.Combine(Work, "C:")))
    End Sub

    ' With the archive's Content-Length, and with none (its size is then unknown).
    <Theory>
    <InlineData(-1)>
    <InlineData(0)>
    Public Sub UpdateReplacesTheInstallFolderAndStartsTheMainProgram(length As Integer)
        ' With -1 the real body length is sent as Content-Length; with 0 no such header is sent,
        ' so the size is unknown until the server closes.
        Start(Serve(Zip(Path.Combine(Root, "stubs", "bin", "Debug", "net48", "Global Access.exe")), length), Install)
        ' Output is read asynchronously before waiting so a full pipe cannot block the process;
        ' the main program's line is expected here too.
        Dim output = Updater.StandardOutput.ReadToEndAsync()
        Assert.True(Updater.WaitForExit(30000) AndAlso output.Wait(30000))
        Assert.Contains("Main program started", output.Result)
        ' Only the extracted file may remain, so old.txt must be gone.
        Assert.Equal({"Global Access.exe"}, Directory.GetFiles(Install).Select(AddressOf Path.GetFileName))
    End Sub

    ' The error branches: the archive missing on the server, an archive that is no zip, and one without the main program.
    <Theory>
    <InlineData("missing", "Could not download the update(s)!", "old.txt")>
    <InlineData("no zip", "Central Directory corrupt", Nothing)>
    <InlineData("no main program", "Could not start Global Access!", "readme.txt")>
    Public Sub FailedUpdateSaysSoAndExits(archive As String, message As String, installed As String)
        Dim readme = Path.Combine(Work, "readme.txt")
        File.WriteAllText(readme, "readme")
        ' "missing" makes Serve answer 404, "no zip" serves plain bytes, and any other value
        ' serves a zip holding only readme.txt.
        Start(Serve(If(archive = "missing", Nothing, If(archive = "no zip", Encoding.ASCII.GetBytes("no zip"), Zip(readme)))), Install)
        Assert.Contains(message, Answer("Return"))
        Assert.True(Updater.WaitForExit(20000))
        ' Nothing means the install folder ends up empty; the 404 case keeps old.txt.
        Assert.Equal(If(installed Is Nothing, {}, {installed}), Directory.GetFiles(Install).Select(AddressOf Path.GetFileName))
        ' After a failed download, no download file may be left behind.
        If archive = "missing" Then Assert.False(File.Exists(Path.Combine(TempFolder, "files.tmp")))
    End Sub

    <Fact>
    Public Sub CancelAsksFirstAndYesEndsTheUpdate()
        ' Announces 1000000 bytes but sends 1000 and holds the connection, so the download stays
        ' in progress while Cancel is clicked.
        Start(Serve(New Byte(999) {}, 1000000), Install)
        ClickCancel()
        Assert.Contains("Do you want to cancel the update(s)?", Answer("n"))
        ' Answering "n" must leave the updater running two seconds later.
        Assert.False(Updater.WaitForExit(2000))
        ClickCancel()
        Answer("y")
        Assert.True(Updater.WaitForExit(20000))
        Assert.False(Directory.Exists(TempFolder))
        Assert.Equal({"old.txt"}, Directory.GetFiles(Install).Select(AddressOf Path.GetFileName))
    End Sub

    Private Sub Start(link As String, ParamArray args As String())
        ' Output is redirected so the update test can read the main program's line.
        Dim info As New ProcessStartInfo("mono") With {.WorkingDirectory = Work, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(Root, "src", "bin", "Debug", "net48", "Updater.exe"))
        For Each arg In args : info.ArgumentList.Add(arg) : Next
        ' Asks Mono to map the Windows-style paths the updater uses onto this file system.
        info.Environment("MONO_IOMAP") = "all"
        ' The download address reaches the updater only through this environment variable.
        If link IsNot Nothing Then info.Environment("UPDATE_LINK") = link
        Updater = Process.Start(info)
    End Sub

    Private Function Zip(file As String) As Byte()
        Dim archive = Path.Combine(Work, "archive.zip")
        Using zipped = ZipFile.Open(archive, ZipArchiveMode.Create)
            zipped.CreateEntryFromFile(file, Path.GetFileName(file))
        End Using
        Return IO.File.ReadAllBytes(archive)
    End Function

    ' Answers one request on 127.0.0.1 with body (404 when it is Nothing); given a Content-Length,
    ' it sends that instead of the body's and holds the connection open until the test ends; given 0, it sends none.
    Private Function Serve(body As Byte(), Optional length As Integer = -1) As String
        ' Port 0 lets the system pick a free port, which LocalEndpoint then supplies for the
        ' returned URL.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Task.Run(Sub()
                     Using client = listener.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream)
                         ' Skips the request line and headers up to the blank line; the requested
                         ' path is never checked.
                         Do While reader.ReadLine() <> "" : Loop
                         ' Example: a 1000-byte body with length 1000000 gives "200 OK" and
                         ' "Content-Length: 1000000"; with -1 it gives "Content-Length: 1000".
                         Dim head = If(body Is Nothing, "404 Not Found" & vbCrLf & "Content-Length: 0",
                                       "200 OK" & If(length = 0, "", vbCrLf & "Content-Length: " & If(length < 0, body.Length, length)))
                         stream.Write(Encoding.ASCII.GetBytes("HTTP/1.0 " & head & vbCrLf & vbCrLf))
                         If body IsNot Nothing Then stream.Write(body)
                         If length > 0 Then Hold.WaitOne()
                     End Using
                     ' The listener stops after one request.
                     listener.Stop()
                 End Sub)
        Return "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/Global-Access/LastedVersionFiles.zip"
    End Function

    ' Clicks Cancel once the download shows its progress (each control is a window named by its text).
    Private Shared Sub ClickCancel()
        ' Waits for the progress label, so Cancel is not clicked before the download has started.
        Window("^Downloaded: ")
        Run("xdotool", "mousemove", "--window", Window("^Cancel$"), "10", "10")
        ' The pause lets the pointer move finish before the click is sent.
        Threading.Thread.Sleep(300)
        Run("xdotool", "click", "1")
    End Sub

    ' Waits for a message box, returns its text and answers it with the key.
    Private Shared Function Answer(key As String) As String
        ' Up to 50 tries, 200 ms apart; if no box text is ever copied, it returns "" and the
        ' caller's Contains check fails.
        For i = 1 To 50
            Dim box = Window("^(Global Access|Updater)$")
            Run("xdotool", "key", "--window", box, "ctrl+c")
            Dim text = Run("xclip", "-o", "-selection", "clipboard")
            ' The text counts as the box's only if it contains "---"; until then the clipboard may
            ' be empty or hold older text.
            If text.Contains("---") Then Run("xdotool", "key", "--window", box, key) : Return text
            Threading.Thread.Sleep(200)
        Next
        Return ""
    End Function

    Private Shared Function Window(title As String) As String
        For i = 1 To 100
            ' xdotool prints one window id per line, and the first one is used.
            Dim id = Run("xdotool", "search", "--onlyvisible", "--name", title).Split(vbLf)(0)
            If id <> "" Then Return id
            Threading.Thread.Sleep(200)
        Next
        ' Reached after 100 tries at 200 ms, about 20 seconds.
        Throw New TimeoutException(title)
    End Function

    Private Shared Function Run(file As String, ParamArray args As String()) As String
        Dim info As New ProcessStartInfo(file) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each arg In args : info.ArgumentList.Add(arg) : Next
        Using tool = Process.Start(info)
            ' Output is read before waiting so a full pipe cannot stall the tool; a tool still
            ' running after 10 seconds is killed, and whatever it printed is returned trimmed.
            Dim output = tool.StandardOutput.ReadToEndAsync()
            If Not tool.WaitForExit(10000) Then tool.Kill()
            Return output.Result.Trim()
        End Using
    End Function
End Class
