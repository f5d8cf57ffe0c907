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

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Directory.GetFiles("/", "pim*.vol").Concat(Directory.GetFiles(AppDir, "pim*.vol"))
            File.Delete(f)
        Next
    End Sub

    ' Runs the program, presses one key in each dialog, waits for it to end and returns what it printed.
    Private Function Run(ParamArray keys() As String) As String
        Dim info As New ProcessStartInfo("mono", "--trace=M:Microsoft.VisualBasic.Interaction:MsgBox """ &
                                         Path.Combine(AppDir, "Pim2hw3.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Encoding.UTF8
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEndAsync()
            For Each key In keys
                ' The key is pressed again until its dialog has gone, as a dialog just shown may miss it.
                Dim deadline = DateTime.Now.AddSeconds(30)
                Dim window = ""
                Do
                    Assert.True(DateTime.Now < deadline AndAlso Not p.HasExited, "no dialog took " & key)
                    If window <> "" Then Xdotool("key --window " & window & " " & key)
                    Threading.Thread.Sleep(300)
                    Dim shown = Xdotool("search --onlyvisible --name ^Pim2hw3$")
                    If window <> "" AndAlso shown <> window Then Exit Do
                    window = shown
                Loop
            Next
            If Not p.WaitForExit(30000) Then p.Kill()
            Assert.True(p.HasExited, "the program did not end")
            Return output.Result
        End Using
    End Function

    Private Shared Function Xdotool(arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p = Process.Start(info)
            Dim lines = p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            p.WaitForExit()
            Return If(lines.Length = 0, "", lines(0))
        End Using
    End Function

    ' The first line of each message that the program showed, in order.
    Private Shared Function Messages(output As String) As String()
        Return Regex.Matches(output, "ENTER: Microsoft\.VisualBasic\.Interaction:MsgBox [^\[]*\[STRING:[^:]*:([^\r\n\]]*)").
            Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function PimFiles() As String()
        Return Directory.GetFiles("/", "pim*.vol").Concat(Directory.GetFiles(AppDir, "pim*.vol")).ToArray()
    End Function

    <Fact>
    Public Sub WithoutPimVolShowsUnsupportedDeviceAndCreatesNothing()
        Dim output = Run("Return")
        Assert.Equal({"対応したWindows Mobile端末ではありません。"}, Messages(output))
        Assert.Empty(PimFiles())
    End Sub
End Class
