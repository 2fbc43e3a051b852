Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

' Serves a folder of stand-in update sites on 127.0.0.1 with python3's http.server.
Public Class SiteServer
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets a fresh, uniquely named temp folder. Sites and app installs both live
    ''' under it, so Dispose removes all of them at once.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Public ReadOnly Address As String
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' Port 0 lets http.server choose a free port. The -u flag unbuffers its stdout, so the
        ' "Serving HTTP" banner reaches ReadLine at once.
        Server = Process.Start(New ProcessStartInfo("python3", "-u -m http.server 0 --bind 127.0.0.1 --directory " & Root) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Server.BeginErrorReadLine()
        'Serving HTTP on 127.0.0.1 port N (http://127.0.0.1:N/) ...
        Address = Server.StandardOutput.ReadLine().Split("("c, ")"c)(1)
    End Sub

    ''' <summary>
    ''' The server is stopped before Root is deleted. The recursive delete also removes every
    ''' install, since Install places them under Root.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Directory.Delete(Root, True)
    End Sub

End Class

''' <summary>
''' IClassFixture shares one SiteServer across all tests here, so each test lays out its own
''' GUID-named site rather than reusing one.
''' </summary>
Public Class UpdaterTests
    Implements IClassFixture(Of SiteServer)

    ''' <summary>
    ''' The version theory expects this address to produce the "No Internet Access" line.
    ''' </summary>
    Const Unreachable As String = "http://127.0.0.1:1/"
    Private ReadOnly Server As SiteServer

    Public Sub New(server As SiteServer)
        Me.Server = server
    End Sub

    ' Lays out a site (UpdaterVersion, Updater/FileList unless Nothing, and the given files) and returns its address.
    Private Function Site(version As String, fileList As String, ParamArray files As String()) As String
        Dim name = Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(Path.Combine(Server.Root, name, "Updater"))
        ' The version goes on the first line, with a second line after it.
        File.WriteAllText(Path.Combine(Server.Root, name, "UpdaterVersion"), version & vbLf & "Changes")
        If fileList IsNot Nothing Then File.WriteAllText(Path.Combine(Server.Root, name, "Updater", "FileList"), fileList)
        For Each f In files
            ' Each body is "new " plus the site-relative path. For example, Updater/Older.txt
            ' holds "new Updater/Older.txt", so a downloaded copy shows which file it came from.
            File.WriteAllText(Path.Combine(Server.Root, name, f), "new " & f)
        Next
        Return Server.Address & name & "/"
    End Function

    ' Copies the built program and the harness into a new app folder, beside the sites, whose config points at the site.
    Private Function Install(site As String) As String
        ' The extra "app" level gives each install a parent folder of its own. The viewer test and
        ' the Outside.txt check both use that parent.
        Dim app = Path.Combine(Server.Root, "installs", Guid.NewGuid().ToString("N"), "app")
        Directory.CreateDirectory(app)
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        ' Every <value> element is replaced with the site address. The same text is then written
        ' for the harness, whose process hosts MainForm and so reads its own exe.config.
        Dim config = Regex.Replace(File.ReadAllText(Path.Combine(app, "TCVupdater.exe.config")), "<value>.*</value>", "<value>" & site & "</value>")
        File.WriteAllText(Path.Combine(app, "TCVupdater.exe.config"), config)
        File.WriteAllText(Path.Combine(app, "TCVupdater.Tests.exe.config"), config)
        Return app
    End Function

    Private Function Start(app As String, exe As String, Optional arguments As String = "") As Process
        ' The path is quoted so that spaces in the temp folder stay in one argument. Only stdout
        ' is redirected, for Output to read.
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(app, exe) & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    Private Function Output(harness As Process) As String()
        ' ReadToEnd returns only once the harness exits and closes stdout, so Output also waits
        ' for the run to end.
        Return harness.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Sub StartsAndKeepsItsWindow()
        Dim windows = ""
        Using updater = Start(Install(Unreachable), "TCVupdater.exe")
            For i = 1 To 60
                Thread.Sleep(500)
                ' Polls up to 60 times at 500 ms, about 30 s, for the quoted window title in the X
                ' window tree.
                windows = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd()
                If windows.Contains("""TeslaCam Viewer II Updater""") Then Exit For
            Next
            Thread.Sleep(1000)
            ' HasExited is read before Kill so the kill is not mistaken for the updater quitting.
            ' Kill is needed because nothing else closes the window.
            Dim stayedUp = Not updater.HasExited
            updater.Kill()
            Assert.Contains("""TeslaCam Viewer II Updater""", windows)
            Assert.True(stayedUp)
        End Using
    End Sub

    <Theory>
    <InlineData("9.9.9.9", True, " ** TeslaCam Viewer Updater is out of date ** - Please Download The New Updater v9.9.9.9")>
    <InlineData("1.0.0.0", False, "TCVupdater is up to date - v1.0.0.0", " ~~~ Error downloading list of files to update ~~~")>
    <InlineData(Nothing, True, " --No Internet Access-- Unable to check for new updates.")>
    Sub ChecksItsOwnVersionBeforeReadingTheFileList(version As String, hasFileList As Boolean, ParamArray expected As String())
        ' A newer version must stop the run before FileList is read even though FileList exists. A
        ' matching version with no FileList must report the list error.
        Dim address = If(version Is Nothing, Unreachable, Site(version, If(hasFileList, "TCVupdater.exe | 1.0.0.0", Nothing)))
        Assert.Equal(expected.Concat({"Open: True"}), Output(Start(Install(address), "TCVupdater.Tests.exe", "5")))
    End Sub

    <Fact>
    Sub DownloadsMissingAndOlderFilesIntoTheAppFolderOnly()
        ' A blank line and "Short.txt" (no version) yield no output lines. Gone.txt is listed but
        ' absent from the site, and ../Outside.txt points outside the app folder.
        Dim app = Install(Site("1.0.0.0", "Missing.txt | 1.0" & vbLf & vbLf & "Short.txt" & vbLf & "Older.txt | 1.0" & vbLf & "Versioned.dll | 0.0" & vbLf & "Gone.txt | 1.0" & vbLf &
                               "TCVupdater.exe | 1.0.0.0" & vbLf & "../Outside.txt | 1.0", "Updater/Missing.txt", "Updater/Older.txt", "Updater/Versioned.dll", "Outside.txt"))
        File.WriteAllText(Path.Combine(app, "Older.txt"), "old")
        File.Copy(Path.Combine(app, "TCVupdater.exe"), Path.Combine(app, "Versioned.dll"))
        ' Kept to prove that the entry equal to its own version leaves the exe untouched.
        Dim ownExe = File.ReadAllBytes(Path.Combine(app, "TCVupdater.exe"))
        Dim lines = Output(Start(app, "TCVupdater.Tests.exe", "60"))
        Assert.Equal("new Updater/Missing.txt", File.ReadAllText(Path.Combine(app, "Missing.txt")))
        Assert.Equal("new Updater/Older.txt", File.ReadAllText(Path.Combine(app, "Older.txt")))
        Assert.Equal(ownExe, File.ReadAllBytes(Path.Combine(app, "TCVupdater.exe")))
        Assert.Equal("new Updater/Versioned.dll", File.ReadAllText(Path.Combine(app, "Versioned.dll")))
        Assert.False(File.Exists(Path.Combine(app, "..", "Outside.txt")))
        ' Take(13) ignores the harness's later Asked and Open lines.
        Assert.Equal({"TCVupdater is up to date - v1.0.0.0", "Found: Missing.txt v0.0.0.0", "Downloading: Missing.txt v1.0 - Done!", "Found: Older.txt v0.0.0.0", "Downloading: Older.txt v1.0 - Done!",
                      "Found: Versioned.dll v1.0.0.0", "Downloading: Versioned.dll v0.0 - Done!", "Found: Gone.txt v0.0.0.0", "Downloading: Gone.txt v1.0", " ~~~ Error Downloading File ~~~ ",
                      "TCVupdater.exe is up to date - v1.0.0.0", " ~~~ Skipping invalid file entry: ../Outside.txt ~~~", "Done Downloading All Files"}, lines.Take(13))
    End Sub

    <Fact>
    Sub WaitsWhileTheViewerRuns()
        Dim app = Install(Site("1.0.0.0", "Waited.txt | 1.0", "Updater/Waited.txt"))
        ' ".." puts the file beside the app folder, named as the updater's wait message names the
        ' viewer but without ".exe".
        Dim viewer = Path.Combine(app, "..", "TeslaCam Viewer II")
        ' /bin/sleep runs under that name for 60 s.
        File.Copy("/bin/sleep", viewer)
        Dim running = Process.Start(viewer, "60")
        Dim harness = Start(app, "TCVupdater.Tests.exe", "60")
        ' After five seconds the updater must still be waiting. Killing the process then lets the
        ' download go ahead, which the later asserts check.
        Thread.Sleep(5000)
        Dim downloadedWhileRunning = File.Exists(Path.Combine(app, "Waited.txt"))
        running.Kill()
        Dim lines = Output(harness)
        Assert.False(downloadedWhileRunning)
        Assert.Equal({"  **** Waiting for TeslaCam Viewer II.exe to close .... **** ", "TCVupdater is up to date - v1.0.0.0", "Found: Waited.txt v0.0.0.0", "Downloading: Waited.txt v1.0 - Done!"}, lines.Take(4))
        Assert.True(File.Exists(Path.Combine(app, "Waited.txt")))
    End Sub

    <Fact>
    Sub AsksToRelaunchOnceAllFilesAreDoneAndNoLeavesItOpen()
        ' The only entry matches the exe's version, so nothing downloads and the relaunch question
        ' follows. The harness answers No, and the form stays open.
        Dim lines = Output(Start(Install(Site("1.0.0.0", "TCVupdater.exe | 1.0.0.0")), "TCVupdater.Tests.exe", "60"))
        Assert.Equal({"TCVupdater is up to date - v1.0.0.0", "TCVupdater.exe is up to date - v1.0.0.0", "Done Downloading All Files", "Asked: Relaunch TeslaCam Viewer II?", "Open: True"}, lines)
    End Sub

End Class
