Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

' Starts the built Pim2hw3.exe under Mono as a user would and answers each of its dialogs with
' xdotool. Mono's trace of MsgBox prints what every dialog said.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly AppDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly PimFile As String = "/pim.vol"
    Private ReadOnly BakFile As String = Path.Combine(AppDir, "pim.vol")
    Private ReadOnly Old As Byte() = {1, 2, 3}
    Private ReadOnly Bak As Byte() = {4, 5, 6}
    Private Const RestoreQuestion As String = "バックアップされたpim.volが存在しています。"
    ' The 1 KiB blocks that the program may write to one file; a small number leaves it short of storage.
    Private Blocks As String = "unlimited"

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In PimFiles()
            File.Delete(f)
        Next
    End Sub

    ' Runs the program, presses one key in each dialog, waits for it to end and returns what it printed.
    Private Function Run(ParamArray keys() As String) As String
        ' The shell ignores SIGXFSZ so that a write past the ulimit fails as an I/O error inside
        ' the program instead of killing it, and exec replaces the shell with mono so that the
        ' process object, its exit and Kill all refer to the program itself.
        Dim info As New ProcessStartInfo("sh", "-c ""trap '' XFSZ; ulimit -f " & Blocks &
                                         "; exec mono --trace=M:Microsoft.VisualBasic.Interaction:MsgBox '" &
                                         Path.Combine(AppDir, "Pim2hw3.exe") & "'""")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Encoding.UTF8
        ' MONO_IOMAP=all has Mono map Windows-style paths onto this file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            ' Reading stdout starts before any key is sent, so the pipe keeps draining while
            ' dialogs are answered and the program cannot block on a full buffer.
            Dim output = p.StandardOutput.ReadToEndAsync()
            For Each key In keys
                ' The key is pressed again until its dialog has gone, as a dialog just shown may miss it.
                Dim deadline = DateTime.Now.AddSeconds(30)
                Dim window = ""
                Do
                    ' Fails if 30 seconds pass, or if the program exits before a dialog took this
                    ' key.
                    Assert.True(DateTime.Now < deadline AndAlso Not p.HasExited, "no dialog took " & key)
                    ' The first pass only finds the window, so a key is sent from the second pass
                    ' on.
                    If window <> "" Then Xdotool("key --window " & window & " " & key)
                    Threading.Thread.Sleep(300)
                    ' Yields the first visible window titled exactly Pim2hw3, or an empty string
                    ' when none is shown.
                    Dim shown = Xdotool("search --onlyvisible --name ^Pim2hw3$")
                    ' The loop ends once the window differs, either because no dialog is shown or
                    ' because a new dialog has a new id.
                    If window <> "" AndAlso shown <> window Then Exit Do
                    window = shown
                Loop
            Next
            ' If the program outlives the wait it is killed, and the next assertion then fails the
            ' test.
            If Not p.WaitForExit(30000) Then p.Kill()
            Assert.True(p.HasExited, "the program did not end")
            ' Result blocks until the program closes stdout.
            Return output.Result
        End Using
    End Function

    Private Shared Function Xdotool(arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p = Process.Start(info)
            ' Only the first window id xdotool prints is used.
            Dim lines = p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            p.WaitForExit()
            Return If(lines.Length = 0, "", lines(0))
        End Using
    End Function

    ' The first line of each message that the program showed, in order.
    Private Shared Function Messages(output As String) As String()
        ' The trace prints the MsgBox prompt as [STRING:...:text], and the capture stops at a line
        ' end or ']', so a multi-line prompt yields only its first line.
        Return Regex.Matches(output, "ENTER: Microsoft\.VisualBasic\.Interaction:MsgBox [^\[]*\[STRING:[^:]*:([^\r\n\]]*)").
            Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function PimFiles() As String()
        ' Both stamped names (pim-org-*, pim-bak-*) and plain pim.vol match, in the root and
        ' beside the program, so Dispose removes everything a test made.
        Return Directory.GetFiles("/", "pim*.vol").Concat(Directory.GetFiles(AppDir, "pim*.vol")).ToArray()
    End Function

    <Fact>
    Public Sub WithoutPimVolShowsUnsupportedDeviceAndCreatesNothing()
        Dim output = Run("Return")
        Assert.Equal({"対応したWindows Mobile端末ではありません。"}, Messages(output))
        Assert.Empty(PimFiles())
    End Sub

    <Fact>
    Public Sub BackupCopiesPimVolBesideTheProgramOnlyAfterYes()
        File.WriteAllBytes(PimFile, Old)
        ' Answering n leaves no copy beside the program.
        Assert.Equal({"pim.volのバックアップを開始してよろしいですか？"}, Messages(Run("n")))
        Assert.False(File.Exists(BakFile))
        Assert.Equal({"pim.volのバックアップを開始してよろしいですか？", "pim.volのバックアップが完了しました。"},
                     Messages(Run("y", "Return")))
        Assert.Equal(Old, File.ReadAllBytes(BakFile))
        Assert.Equal(Old, File.ReadAllBytes(PimFile))
    End Sub

    <Fact>
    Public Sub RestoreSwapsInTheBackupAndKeepsBothUnderOneStamp()
        File.WriteAllBytes(PimFile, Old)
        File.WriteAllBytes(BakFile, Bak)
        Assert.Equal({RestoreQuestion}, Messages(Run("n")))
        Assert.Equal(Old, File.ReadAllBytes(PimFile))
        Assert.Equal(Bak, File.ReadAllBytes(BakFile))

        ' The stamp is taken before and after the run, since the minute may roll over while the
        ' program works.
        Dim before = DateTime.Now.ToString("yyyyMMddHHmm")
        ' y restores, Return closes the completion notice and n declines the reset question.
        Dim output = Run("y", "Return", "n")
        Dim after = DateTime.Now.ToString("yyyyMMddHHmm")
        Assert.Equal({RestoreQuestion, "pim.volの復元が完了しました。", "復元したpim.volを適用するには再起動が必要です。"},
                     Messages(output))
        Assert.DoesNotContain("Power", output)
        ' Skips the 8 characters of "pim-org-" and keeps the 12 of yyyyMMddHHmm.
        Dim stamp = Path.GetFileName(Directory.GetFiles("/", "pim-org-*.vol").Single()).Substring(8, 12)
        Assert.Contains(stamp, {before, after})
        Assert.Equal(Old, File.ReadAllBytes("/pim-org-" & stamp & ".vol"))
        Assert.Equal(Bak, File.ReadAllBytes(Path.Combine(AppDir, "pim-bak-" & stamp & ".vol")))
        Assert.Equal(Bak, File.ReadAllBytes(PimFile))
        Assert.False(File.Exists(BakFile))
    End Sub

    <Fact>
    Public Sub RestoreShortOfStorageOrOntoAnExistingStampShowsTheErrorAndChangesNothing()
        File.WriteAllBytes(PimFile, Old)
        ' 8192 bytes are 8 KiB, twice the 4-block limit set next, so the copy cannot fit.
        Dim large = New Byte(8191) {}
        File.WriteAllBytes(BakFile, large)
        Blocks = "4"
        Assert.Equal({RestoreQuestion, "予期しないエラーが発生しました。"}, Messages(Run("y", "Return")))
        Assert.Equal(Old, File.ReadAllBytes(PimFile))
        Assert.Equal(large, File.ReadAllBytes(BakFile))
        ' A failed restore leaves no stamped original behind.
        Assert.Empty(Directory.GetFiles("/", "pim-org-*.vol"))

        Blocks = "unlimited"
        File.WriteAllBytes(BakFile, Bak)
        ' Original files stamped now and a minute later already exist, so whichever minute the
        ' program reads, its target name is taken.
        For Each later In {0, 1}
            File.WriteAllBytes("/pim-org-" & DateTime.Now.AddMinutes(later).ToString("yyyyMMddHHmm") & ".vol", Old)
        Next
        Assert.Equal({RestoreQuestion, "予期しないエラーが発生しました。"}, Messages(Run("y", "Return")))
        Assert.Equal(Old, File.ReadAllBytes(PimFile))
        Assert.Equal(Bak, File.ReadAllBytes(BakFile))
    End Sub

    <Fact>
    Public Sub YesAtTheResetQuestionAsksTheDeviceForAForcedReset()
        File.WriteAllBytes(PimFile, Old)
        File.WriteAllBytes(BakFile, Bak)
        ' Here y is also given to the reset question.
        Dim output = Run("y", "Return", "y")
        Assert.Equal(3, Messages(output).Length)
        ' The output must show PowerPolicyNotify(3, 1) and later SetSystemPowerState, with any
        ' lines between them.
        Assert.Matches("PowerPolicyNotify\(3, 1\)\r?\n(.*\n)*SetSystemPowerState\(NULL, 0x800000, 0x1000\)", output)
    End Sub
End Class
