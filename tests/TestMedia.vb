Imports System.IO
Imports Xunit

''' <summary>
''' A temporary folder per test, and the tools that make the test media in it.
''' </summary>
Public MustInherit Class TestMedia
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "lordetro-tests-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>Runs a tool with its arguments in the folder and checks that it succeeded.</summary>
    Protected Sub RunTool(fileName As String, ParamArray args As String())
        Dim info As New ProcessStartInfo(fileName) With {.WorkingDirectory = Folder, .RedirectStandardError = True}
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using tool = Process.Start(info)
            Dim errors = tool.StandardError.ReadToEnd()
            tool.WaitForExit()
            Assert.True(tool.ExitCode = 0, errors)
        End Using
    End Sub

    ''' <summary>A line of words timed one after another from startMs, each lasting stepMs.</summary>
    Protected Shared Function TimedLine(text As String, startMs As Long, stepMs As Long) As LyricLine
        Dim line = LyricTiming.LineFromText(text)
        For Each word In line.Words
            word.StartMs = startMs
            word.EndMs = startMs + stepMs
            startMs += stepMs
        Next
        Return line
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
