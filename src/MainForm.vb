Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Threading
Imports System.IO.Compression
Imports Microsoft.VisualBasic.FileIO

Public Class MainForm

    Public DownloadClient As New WebClient

    Dim UPTODATE As Boolean = False
    Dim Rows() As String = {}

    Dim DownloadCount As Integer = 0
    Dim CurrentlyDownloading As Boolean = False
    Dim CurrentDownloadFile As String = ""


    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Not IsTeslaCamViewerClosed() Then
            OutputList.Items.Add("  **** Waiting for TeslaCam Viewer II.exe to close .... **** ")
        End If

        CheckForNewUpdater()

    End Sub

    Function IsTeslaCamViewerClosed() As Boolean
        Dim processName As String = "TeslaCam Viewer II"
        Try
            Dim RunningProcesses As Process() = Process.GetProcesses

            For Each proc As Process In RunningProcesses
                If processName = proc.ProcessName Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub CheckForNewUpdater()
        Try
            'Find Version of TCVupdater
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(My.Settings.UpdateSite & "UpdaterVersion"), HttpWebRequest)
            Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
            Dim MajorVersion As String = sr.ReadLine()
            Dim Changes As String = sr.ReadToEnd
            sr.Close()


            Dim currVer As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.StartupPath & "\TCVupdater.exe")

            If MajorVersion <> currVer.FileVersion Then
                OutputList.Items.Add(" ** TeslaCam Viewer Updater is out of date ** - Please Download The New Updater v" & MajorVersion)
                UPTODATE = False
            Else
                OutputList.Items.Add("TCVupdater is up to date - v" & MajorVersion)
                UPTODATE = True

                Download()

            End If

        Catch ex As Exception
            OutputList.Items.Add(" --No Internet Access-- Unable to check for new updates.")
            UPTODATE = False
        End Try

    End Sub


    Sub Download()

        Try
            'Find latest available files
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(My.Settings.UpdateSite & "Updater/FileList"), HttpWebRequest)
            Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
            Dim I As Integer = 0

            While Not sr.EndOfStream
                ReDim Preserve Rows(I)
                Rows(I) = sr.ReadLine
                I = I + 1

            End While


            sr.Close()

            Timer1.Start()

        Catch ex As Exception
            OutputList.Items.Add(" ~~~ Error downloading list of files to update ~~~")
        End Try

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Try


            ' READ ME!!! ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            ' The current download method downloads one file at a time.
            ' If the download hasn't completed, do no start a new one (Prevents interrupting a download part way, disturbing the file)
            ' Once the download is completed it is detected in the "client_DownloadCompleted" Event.
            ' Since it is the event that detects a complete, it is called repeatedly and we have to ensure that it is not
            ' called more than once per file download. This is the job of "DownloadCount".
            ' Sometimes, the app is closed in the middle of this process, so until TCVII is closed, we can't update it,
            ' whell waiting for it to close, only a text box message displays instead of a file download progress.
            ' This update is executed repeated by a timer and it is updated each tick.
            ' Each time it ticks, it checks if a download has not been initiated since downloading is not in progress (CurrentlyDownloading)
            ' Then it checks to see if TEslaCam is running or not. If it is running it does nothing, it just keeps ticking waiting for it to close.
            ' When TCVII is closed, it start looking for and tries to download the next update file (DownloadCount)
            ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~





            'will only check for updates if the updater is not currently in the process of updating files
            If CurrentlyDownloading = False Then

                If IsTeslaCamViewerClosed() Then
                    'check if all updates have already been received, if so end the process
                    If DownloadCount >= Rows.Count Then
                        OutputList.Items.Add("Done Downloading All Files")
                        OutputList.TopIndex = OutputList.Items.Count - 1
                        Timer1.Stop()

                        Dim msgboxres As DialogResult = MessageBox.Show("Would you like to relaunch TeslaCam Viewer II?", "Relaunch TeslaCam Viewer II?", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If msgboxres = DialogResult.Yes Then
                            Process.Start(Application.StartupPath + "\TeslaCam Viewer II.exe")
                            End
                        End If

                        Exit Sub
                    End If

                    Dim LineToParse = Rows(DownloadCount)

                    'Find current version of files, Check them against the online files.
                    Using Parser As TextFieldParser = New TextFieldParser(New StringReader(LineToParse))

                        'the update file is structured with filename | version
                        'file1.txt | 2.2.3
                        'file2.txt | 1.0.3
                        'etc
                        Parser.TextFieldType = FileIO.FieldType.Delimited
                        Parser.SetDelimiters("|")
                        Dim currentRow As String()

                        'Loop through all fields in the file.
                        'If any lines are corrupt, skip them and go on.
                        Do While Not Parser.EndOfData
                            Try
                                currentRow = Parser.ReadFields()

                            Catch ex As Exception


                            End Try
                        Loop

                        If currentRow IsNot Nothing AndAlso currentRow.Count > 1 Then


                            Dim UPD_DIR As String = Application.StartupPath
                            Dim CurrVer As String

                            'Only entries that resolve to a location inside the application folder are handled.
                            Dim LocalPath As String = ResolveUpdatePath(UPD_DIR, currentRow(0))
                            If LocalPath Is Nothing Then
                                OutputList.Items.Add(" ~~~ Skipping invalid file entry: " & currentRow(0) & " ~~~")
                                OutputList.TopIndex = OutputList.Items.Count - 1
                                DownloadCount += 1
                                Exit Sub
                            End If

                            If IO.File.Exists(LocalPath) Then
                                Dim V As FileVersionInfo
                                V = FileVersionInfo.GetVersionInfo(LocalPath)

                                If V.FileVersion = Nothing Then
                                    CurrVer = "0.0.0.0"
                                Else
                                    CurrVer = V.FileVersion
                                End If
                            Else 'file was not found
                                CurrVer = "0.0.0.0"
                            End If

                            'sets a default version number for files added to future releases that are not part of this current release.
                            'This fixes an issue where version numbers can be as short as 1.0, but the file properties report version numbers
                            'as 4 bit such as 0.0.0.0
                            Dim DotCounter As Integer = 0
                            For Each ch As String In CurrVer
                                If ch = "." Then DotCounter = DotCounter + 1
                            Next
                            If DotCounter < 3 Then
                                For tx = 0 To 2 - DotCounter
                                    CurrVer = CurrVer + ".0"
                                Next
                            End If

                            Dim OnlineVer As String = currentRow(1)
                            Do While OnlineVer.Split("."c).Length < 4
                                OnlineVer = OnlineVer + ".0"
                            Loop

                            'If the online file's version is the same as the local file, do not replace local file.
                            If CurrVer = OnlineVer Then
                                OutputList.Items.Add(currentRow(0) & " is up to date - v" & currentRow(1))
                                OutputList.TopIndex = OutputList.Items.Count - 1
                            Else

                                '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                'Begin download of newer file from online
                                '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                Dim DownloadFolderUrl As String = My.Settings.UpdateSite & "Updater/"
                                Dim FileToDownload As String = currentRow(0)
                                Dim Username As String = ""
                                Dim Password As String = ""

                                OutputList.Items.Add("Found: " & currentRow(0) & " v" & CurrVer)

                                CurrentDownloadFile = currentRow(0) & " v" & currentRow(1)
                                OutputList.Items.Add("Downloading: " & CurrentDownloadFile)
                                OutputList.TopIndex = OutputList.Items.Count - 1

                                'Setting the Security protocol will allow access to the resources in git hub with "https" links.
                                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                                DownloadClient.Credentials = New NetworkCredential(Password, Username)

                                'Download the file async; This is done to prevent interface uresponsiveness or locks.
                                'downloading files synchronously causes the form to freeze and cease to update.
                                'Async allows the form to continue working while downloads are running in the background.
                                DownloadClient.DownloadFileTaskAsync(DownloadFolderUrl & FileToDownload, LocalPath)

                                'this boolean will keep the timer from executing an update until the last has completed.
                                CurrentlyDownloading = True

                                RemoveHandler DownloadClient.DownloadProgressChanged, AddressOf client_ProgressChanged
                                RemoveHandler DownloadClient.DownloadFileCompleted, AddressOf client_DownloadCompleted
                                AddHandler DownloadClient.DownloadProgressChanged, AddressOf client_ProgressChanged
                                AddHandler DownloadClient.DownloadFileCompleted, AddressOf client_DownloadCompleted
                                'client_DownloadCompleted() will run once the download is complete and this.CurrentlyDownloading is set to False                        


                            End If
                        End If

                        DownloadCount += 1
                    End Using
                End If
            End If
        Catch ex As Exception

            '   This filters the result of a download being completed and notifying the timer.
            '   It seems as though the client_DownloadCompleted event is calling the timer event repeatedly.
            '   The count of what update it is working on wil alter repeatedly causing an error when it executes 
            '   an update command for an update it has already completed. The error is otherwise harmless.

        End Try
    End Sub


    Private Function ResolveUpdatePath(baseDir As String, fileName As String) As String
        Try
            Dim root As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full As String = Path.GetFullPath(Path.Combine(root, fileName))
            If full.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso full.Length > root.Length Then
                Return full
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ' Event to track the progress of download as it continues. Every time a new chunk is downloaded by the WebClient,
    ' it will call this method
    Private Sub client_ProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        'Calculate current download progress and update the progress bar.
        'write the progress in the lables
        Try
            Dim CurrDL As Double = e.BytesReceived
            Dim TotalFile As Double = e.TotalBytesToReceive
            Dim PercentCompleted As Double = CurrDL / TotalFile * 100

            OutputList.Items(OutputList.Items.Count - 1) = "Downloading: " & CurrentDownloadFile & " - " & PercentCompleted.ToString("0.00") & "%"

        Catch ex As Exception

        End Try

    End Sub


    ' This event is raised when the download of a file is complete.
    Private Sub client_DownloadCompleted(sender As Object, e As AsyncCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then Throw e.Error
            OutputList.Items(OutputList.Items.Count - 1) = "Downloading: " & CurrentDownloadFile & " - Done!"
            CurrentlyDownloading = False
        Catch ex As Exception
            OutputList.Items.Add(" ~~~ Error Downloading File ~~~ ")
            CurrentlyDownloading = False
        End Try
    End Sub


End Class
