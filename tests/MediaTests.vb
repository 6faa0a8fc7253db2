Imports System.Reflection
Imports System.Diagnostics

''' <summary>mainFrm's amrPlayer (the page's mp3player): voice messages through ffmpeg and the player, videos through ffplay.</summary>
Public Class MediaTests
    Implements IDisposable

    ''' <summary>
    ''' Holds only the files the constructor copied in, so Dispose deletes those and leaves any file
    ''' that was already at StartupPath.
    ''' </summary>
    Private ReadOnly placed As New List(Of String)

    ''' <summary>The player runs ffmpeg.exe and ffplay.exe from Application.StartupPath, here the test host's folder:
    ''' the scripts the build put beside the program are put there for the test.</summary>
    Public Sub New()
        For Each name As String In {"ffmpeg.exe", "ffplay.exe"}
            Dim target As String = Path.Combine(Application.StartupPath, name)
            If Not File.Exists(target) Then
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), target)
                placed.Add(target)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        placed.ForEach(AddressOf File.Delete)
    End Sub

    Private Shared Function NewPlayer() As Object
        ' amrPlayer is a non-public nested type, and passing True lets Activator use its
        ' non-public parameterless constructor.
        Return Activator.CreateInstance(GetType(mainFrm).GetNestedType("amrPlayer", BindingFlags.NonPublic), True)
    End Function

    Private Shared Sub Run(ByVal program As String, ByVal arguments As String)
        ' With UseShellExecute off, the program runs directly; a nonzero exit fails the test
        ' before later steps use missing output.
        Using p As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>The ids of running processes whose command line (read from /proc, arguments joined by spaces) holds text.</summary>
    Private Shared Function ProcessesWith(ByVal text As String) As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' Each numeric entry under /proc is a process id, and its cmdline separates arguments with
        ' NUL bytes; these become spaces so the text can span arguments.
        For Each dir As String In Directory.GetDirectories("/proc")
            Dim id As Integer
            If Integer.TryParse(Path.GetFileName(dir), id) Then
                Try
                    ' A process can end between listing and reading, and the failed read is then
                    ' skipped.
                    If File.ReadAllText(dir & "/cmdline").Replace(ChrW(0), " ").Contains(text) Then ids.Add(id)
                Catch ex As IOException
                End Try
            End If
        Next
        Return ids
    End Function

    <Fact>
    Public Sub PlayMakesMp3FromAudAndGivesItToPlayer()
        Dim dir As String = NewDir()
        ' Hashing the unique folder name gives an MD5 name of its own to each test, so the mp3
        ' written into the shared workingdir can't collide with another test's.
        Dim md5 As String = fileByteProcessor.GetMd5Hash(Path.GetFileName(dir))
        Directory.CreateDirectory(dir & "/acct/Audio/" & md5)
        Run("sox", "-n -r 8000 -c 1 " & dir & "/in.wav synth 1 sine 440")
        Run("sox", dir & "/in.wav -r 8000 -c 1 " & dir & "/clip.amr-nb")
        ' Skip(6) drops the 6-byte "#!AMR\n" header that starts an AMR-NB file, so the .aud holds
        ' only the frames.
        File.WriteAllBytes(dir & "/acct/Audio/" & md5 & "/5.aud", File.ReadAllBytes(dir & "/clip.amr-nb").Skip(6).ToArray())

        ' The path mixes "/" and "\" as play receives it. For an md5 of abc, the expected output
        ' is TEMP\workingdir\abc5.mp3, built from the hash followed by the file's base name.
        CallPrivate(NewPlayer(), "play", dir & "/acct\Audio\" & md5 & "\5.aud")

        Dim mp3 As String = Environment.GetEnvironmentVariable("TEMP") & "\workingdir\" & md5 & "5.mp3"
        ' The player class records in LastPlayed the last file it was asked to play.
        Assert.Equal(mp3, WMPLib.WindowsMediaPlayerClass.LastPlayed)
        ' The player is given the .mp3 only once ffmpeg has finished it.
        Assert.Empty(ProcessesWith(md5 & "5.mp3"))
        ' Together, no running ffmpeg with the file name and a nonzero length show the conversion
        ' had finished before playing began.
        Assert.True(New FileInfo(mp3).Length > 0)
    End Sub

    <Fact>
    Public Sub PlayRotateStartsFfplayWithChosenAngleOnlyOnOK()
        Dim dir As String = NewDir()
        Dim md5 As String = fileByteProcessor.GetMd5Hash(Path.GetFileName(dir))
        Directory.CreateDirectory(dir & "/acct/Video/" & md5)
        Dim video As String = dir & "/acct/Video/" & md5 & "/" & md5 & "7.mp4"
        Run("ffmpeg", "-loglevel error -f lavfi -i testsrc=duration=5:size=64x48:rate=10 -c:v mpeg4 " & video)
        Dim answer As DialogResult
        ' The rotate dialog is modal, so playrotate blocks inside it. This timer ticks on the same
        ' thread from the dialog's message loop, picks 270 and presses OK or Cancel according to
        ' answer.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each frm As rotatefrm In Application.OpenForms.OfType(Of rotatefrm)().ToList()
                                       frm.cboDegree.SelectedItem = "270"
                                       If answer = DialogResult.OK Then frm.btnOK.PerformClick() Else frm.btnCancel.PerformClick()
                                   Next
                               End Sub
        timer.Start()
        Try
            ' answer is set before each call because the timer reads it when it ticks, not when it
            ' is attached.
            answer = DialogResult.Cancel
            CallPrivate(NewPlayer(), "playrotate", dir & "/acct\Video\" & md5 & "\" & md5 & "7.mp4")
            ' After Cancel, no process with the video's path may exist.
            Assert.Empty(ProcessesWith(md5 & "7.mp4"))

            answer = DialogResult.OK
            CallPrivate(NewPlayer(), "playrotate", dir & "/acct\Video\" & md5 & "\" & md5 & "7.mp4")
            ' The command line must match exactly, including the two spaces before -window_title.
            ' WaitFor allows for ffplay starting after playrotate returns.
            WaitFor(Function() ProcessesWith("ffplay -autoexit -i " & video & " -vf rotate=270*(PI/180)  -window_title").Count > 0, "ffplay was not started with the video and the angle")
        Finally
            timer.Dispose()
            ' Any ffplay left playing the 5-second clip is killed, so it cannot outlive the test.
            For Each id As Integer In ProcessesWith(video)
                Process.GetProcessById(id).Kill()
            Next
        End Try
    End Sub
End Class
