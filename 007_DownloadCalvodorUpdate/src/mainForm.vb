' Downloads one file named on the command line to a local path, showing size, progress and speed
' on the form. Load reads the arguments and starts BackgroundWorker1, which streams the response
' to disk and passes each UI update back through Invoke. The exit code reports the outcome: 0
' success, 1 failure or cancel, 2 missing arguments.
Option Compare Text
Imports System.Net
Imports System.IO
Imports System.ComponentModel
Public Class mainForm
    ''' <summary>
    ''' Load sets these once from the command line, and after that only the worker thread reads
    ''' them.
    ''' </summary>
    Dim whereToSave As String = ""
    Dim component As String = ""
    Dim url As String = ""
    Dim token As String = ""

    Public Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
    Public Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)
    Public Sub DownloadComplete(ByVal cancelled As Boolean)
        btnCancel.Enabled = False
        If cancelled Then
            Label4.Text = "Cancelled"
        Else
            Label4.Text = "Successfully downloaded"
        End If

        If cancelled Then
            Environment.ExitCode = 1
        Else
            Environment.ExitCode = 0
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Sizes are shown in units of 1,048,576 bytes, so a length of 15,000,000 shows as 14.31 MB.
    ''' </summary>
    Public Sub ChangeTexts(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
        Dim speed_mb As Double = speed / 1024 / 1024
        Label3.Text = "File size: " & Math.Round(length / 1024.0 / 1024.0, 2).ToString("####0.00") & " MB"
        Label5.Text = "Downloading: " & component
        Label4.Text = "Downloaded " & Math.Round(position / 1024.0 / 1024.0, 2).ToString("####0.00") & " MB of " & Math.Round(length / 1024.0 / 1024.0, 2).ToString("####0.00") & " MB (" & percent & "%)"
        ' -1 means no timing sample has finished yet. An infinite or huge rate, such as one from a
        ' zero-millisecond sample, fails the second test and leaves the old text in place.
        If speed = -1 Then
            Label2.Text = "Download speed: calculating..."
        ElseIf speed_mb < 100 * 1000 Then
            Label2.Text = "Download speed: " & Math.Round(speed_mb, 2).ToString("####0.00") & " MB/s"
        End If
        ProgressBar1.Value = percent
    End Sub
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim reader As HttpWebResponse
        Try
            Dim req As HttpWebRequest = WebRequest.Create(url)
            req.Headers.Add("Authorization", token)
            req.UserAgent = "Calvodor Update"
            reader = req.GetResponse()
        Catch ex As Exception
            MessageBox.Show("An error occurred while downloading file. Possibe causes:" & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Dim csFailed As New DownloadCompleteSafe(AddressOf Me.DownloadComplete)
            Me.Invoke(csFailed, New Object() {True})
            Exit Sub
        End Try
        ' ContentLength is -1 when the server sends no length, so a size is guessed from the
        ' component name instead.
        Dim totalLength As Long = reader.ContentLength

        If totalLength < 1 Then
            If component.ToLower.IndexOf("catalog") > -1 Then
                totalLength = 15000000
            Else
                totalLength = 100000000
            End If
        End If

        ' Cancel is enabled only once a response has arrived, so a cancel can only happen during
        ' the read loop.
        Me.Invoke(New MethodInvoker(Sub() btnCancel.Enabled = True))

        Dim csChangeTexts As New ChangeTextsSafe(AddressOf Me.ChangeTexts)
        Me.Invoke(csChangeTexts, New Object() {totalLength, 0, 0, 0})

        Dim writer As FileStream = New FileStream(whereToSave, FileMode.Create)
        Dim position As Long
        Dim sw As New Stopwatch
        Dim bytesPerSec As Double = -1

        Dim readCount As Integer = 0
        Dim mustExitForCancelation As Boolean = False
        Do
            ' This is checked before each 4096-byte read, so a cancel takes effect after the chunk
            ' in progress.
            If BackgroundWorker1.CancellationPending Then
                mustExitForCancelation = True
                Exit Do
            End If
            sw.Start()

            Dim buffer(4095) As Byte
            Dim readed As Integer = reader.GetResponseStream().Read(buffer, 0, 4096)
            position += readed
            ' If the guessed size was too small, the total grows with the data, so percent never
            ' exceeds 100 for the progress bar.
            If position > totalLength Then
                totalLength = position
            End If
            Dim percent As Integer = Math.Round(position * 100 / totalLength)
            Me.Invoke(csChangeTexts, New Object() {totalLength, position, percent, bytesPerSec})
            ' A zero-byte read ends the stream. The bar is forced to 100% because the guess can
            ' exceed the real size: 5,000,000 bytes against a 100,000,000-byte guess would
            ' otherwise show 5%.
            If readed = 0 Then
                Me.Invoke(csChangeTexts, New Object() {totalLength, position, 100, bytesPerSec})
                Exit Do
            End If
            writer.Write(buffer, 0, readed)
            sw.Stop()
            readCount += 1
            ' If every read fills the buffer, 256 reads make 1 MiB, and dividing by the timed
            ' seconds gives bytes per second. For example, 500 ms gives 2,097,152 B/s, shown as
            ' 2.00 MB/s.
            If readCount >= 256 Then
                bytesPerSec = (1024.0 * 1024.0) / (sw.ElapsedMilliseconds / 1000.0)
                sw.Reset()
                readCount = 0
            End If
        Loop
        ' The file stream is closed before a cancelled download's partial file is deleted.
        reader.GetResponseStream().Close()
        writer.Close()
        If mustExitForCancelation Then
            System.IO.File.Delete(whereToSave)

            Dim csCancelled As New DownloadCompleteSafe(AddressOf Me.DownloadComplete)
            Me.Invoke(csCancelled, New Object() {True})
            Exit Sub
        End If

        Dim csCompleted As New DownloadCompleteSafe(AddressOf Me.DownloadComplete)
        Me.Invoke(csCompleted, New Object() {False})
    End Sub

    Private Sub mainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The exit code stays 130 if the form closes without reaching DownloadComplete or the
        ' argument check.
        Environment.ExitCode = 130
        Label4.Text = ""
        Dim args = System.Environment.GetCommandLineArgs()
        ' Element 0 is the program path, so four values need more than four elements. Any extra
        ' arguments are ignored.
        If args.Length > 4 Then
            whereToSave = args(1)
            component = args(2)
            url = args(3)
            token = args(4)
            Label5.Text = "Downloading: " & component
            Label6.Text = "Save to: " & whereToSave
            BackgroundWorker1.RunWorkerAsync()
        Else
            Environment.ExitCode = 2
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.BackgroundWorker1.CancelAsync()
    End Sub
End Class
