Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Net
Public Class Updater

    ''' <summary>
    ''' Set to True before each exit the code triggers, so the FormClosing handler ends the process
    ''' without asking the user to confirm cancelling.
    ''' </summary>
    Private ReadyToClose As Boolean = False
    ''' <summary>
    ''' The UPDATE_LINK environment variable overrides the built-in download address; If falls back
    ''' to the default only when that variable is Nothing.
    ''' </summary>
    Private link As String = If(Environment.GetEnvironmentVariable("UPDATE_LINK"), "https://updates.example/Global-Access/LastedVersionFiles.zip")
    ''' <summary>
    ''' Measures time from the start of the download, which the progress handler uses to compute an
    ''' average speed.
    ''' </summary>
    Private speedtimer As New Stopwatch
    ''' <summary>
    ''' The target folder comes from the command line; it is deleted and then refilled from the
    ''' downloaded archive.
    ''' </summary>
    Private InstallPath As String

    Private Sub Updater_Load(sender As Object, e As EventArgs) Handles Me.Load
        CheckForIllegalCrossThreadCalls = False
        Dim arg As String = Command()

        If Not arg = "" Then
            ' Quotes are stripped, so a quoted path containing spaces becomes a plain folder path.
            InstallPath = Replace(arg, """", "")
        Else
            MsgBox("Please insert a valid argument!", MsgBoxStyle.Critical)
            ReadyToClose = True
            End
        End If

        ' Work is chained: Downloader starts the download, its completion handler starts
        ' Extractor, and Extractor's completion launches the program.
        Downloader.RunWorkerAsync()

    End Sub

    Private Sub Updater_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' When the user closes the form, Yes removes the temp folder, ignoring errors, and ends
        ' the process; No cancels the close.
        If Not ReadyToClose Then
            If MsgBox("Do you want to cancel the update(s)?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Global Access") = MsgBoxResult.Yes Then
                Try
                    My.Computer.FileSystem.DeleteDirectory("C:\GA_temp", FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex As Exception

                End Try
                End
            Else
                e.Cancel = True
            End If
        Else
            End
        End If
    End Sub

    ''' <summary>
    ''' Only starts the asynchronous download and returns; the result arrives later through
    ''' client_DownloadCompleted.
    ''' </summary>
    Private Sub Downloader_DoWork(sender As Object, e As DoWorkEventArgs) Handles Downloader.DoWork
        Try
            Dim client As New WebClient
            AddHandler client.DownloadProgressChanged, AddressOf client_ProgressChanged
            AddHandler client.DownloadFileCompleted, AddressOf client_DownloadCompleted

            My.Computer.FileSystem.CreateDirectory("C:\GA_temp")
            Try
                ' Removes any leftover file from an earlier run; the error when it is absent is
                ' ignored.
                My.Computer.FileSystem.DeleteFile("C:\GA_temp\files.tmp")
            Catch ex As Exception

            End Try

            speedtimer.Start()
            client.DownloadFileAsync(New Uri(link), "C:\GA_temp\files.tmp")
        Catch ex As Exception
            MsgBox("Could not download the update(s)!", MsgBoxStyle.Critical, "Global Access")
            ReadyToClose = True
            End
        End Try

    End Sub

    Private Sub client_ProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        ' Re-calls itself on the UI thread when the event is raised on another thread, because it
        ' updates form controls.
        If InvokeRequired Then Invoke(New DownloadProgressChangedEventHandler(AddressOf client_ProgressChanged), sender, e) : Exit Sub
        Dim received As Double = e.BytesReceived
        Dim total As Double = e.TotalBytesToReceive
        ' The percentage falls back to 0 when the total size is unknown. For example, 512000 of
        ' 2048000 bytes gives 25.
        Dim percentage As Double = If(total > 0, (received / total) * 100, 0)

        ' Sizes divide by 1024 and then by 1000, so 2048000 bytes shows as 2 MB.
        LabelSize.Text = "Downloaded: " & Math.Round(received / 1024 / 1000, 2).ToString & " MB out of " & Math.Round(total / 1024 / 1000, 2).ToString & " MB"
        ProgressBarSystem.Value = CInt(Math.Truncate(percentage))
        LabelPourcentage.Text = CInt(Math.Truncate(percentage)) & "%"
        ' Shows the average speed since the start. For example, 1024000 bytes after 2 seconds
        ' shows 0.5 MB/s.
        LabelSpeed.Text = "Speed: " & Math.Round(received / 1024 / 1000 / speedtimer.Elapsed.TotalSeconds, 2).ToString & " MB/s"
    End Sub

    Private Sub client_DownloadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If InvokeRequired Then Invoke(New AsyncCompletedEventHandler(AddressOf client_DownloadCompleted), sender, e) : Exit Sub
        speedtimer.Stop()

        ' On a cancelled or failed download, the partial file is deleted and the process ends
        ' before extraction can start.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            Try
                My.Computer.FileSystem.DeleteFile("C:\GA_temp\files.tmp")
            Catch ex As Exception

            End Try
            MsgBox("Could not download the update(s)!", MsgBoxStyle.Critical, "Global Access")
            ReadyToClose = True
            End
        End If

        LabelSize.Text = "Installing..."
        Extractor.RunWorkerAsync()

    End Sub

    Private Sub Extractor_DoWork(sender As Object, e As DoWorkEventArgs) Handles Extractor.DoWork
        Try
            ' Clears the old installation first, because ExtractToDirectory throws if a target
            ' file already exists; a missing folder is ignored.
            My.Computer.FileSystem.DeleteDirectory(InstallPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception

        End Try

        Try
            My.Computer.FileSystem.CreateDirectory(InstallPath)
            ' The .tmp file is opened as a zip archive whatever its extension.
            ZipFile.ExtractToDirectory("C:\GA_temp\files.tmp", InstallPath)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            ReadyToClose = True
            End
        End Try
    End Sub

    Private Sub Extractor_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles Extractor.RunWorkerCompleted
        LabelSize.Text = "Starting..."

        Try
            ' Starts the installed executable, then ends the updater.
            Process.Start(InstallPath & "\Global Access.exe")
            ReadyToClose = True
            End
        Catch ex As Exception
            MsgBox("Could not start Global Access!", MsgBoxStyle.Critical, "Global Access")
            ReadyToClose = True
            End
        End Try

    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub
End Class
