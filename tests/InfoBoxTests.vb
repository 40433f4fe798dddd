Imports Xunit

''' <summary>Runs under Xvfb; xdotool finds and answers the program's windows.</summary>
Public Class InfoBoxTests
    Shared Function Xdotool(ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True}
        Dim p = Process.Start(info)
        Dim text = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return text
    End Function

    ''' <summary>The first mapped window whose name matches title, other than one already answered; waits 30 s at most.</summary>
    Shared Function WindowNamed(title As String, Optional answered As String = "") As String
        For i = 1 To 300
            Dim found = Xdotool("search", "--onlyvisible", "--name", title).Split(vbLf).FirstOrDefault(Function(w) w <> "" AndAlso w <> answered)
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("no window " & title)
    End Function

    <Fact>
    Sub InfoOpensTheAboutBoxUntilOkIsClicked()
        Using t As New Indenter
            Dim p = t.Start("-s", "-info")
            ' xdotool's search misses the À of the title that Mono gives the window, so the name is read back whole.
            Dim box = WindowNamed("propos de tm4Indenter$")
            Assert.Equal("À propos de tm4Indenter", Xdotool("getwindowname", box).Trim())
            Dim size = Xdotool("getwindowgeometry", "--shell", box).Split(vbLf)
            Dim width = CInt(size.First(Function(l) l.StartsWith("WIDTH=")).Substring(6))
            Dim height = CInt(size.First(Function(l) l.StartsWith("HEIGHT=")).Substring(7))
            Assert.False(p.HasExited)
            ' The OK button sits in the box's bottom right corner.
            Xdotool("mousemove", "--window", box, (width - 57).ToString, (height - 26).ToString, "click", "1")
            Assert.Equal(0, t.Finish(p))
        End Using
    End Sub

    <Fact>
    Sub ConfigArgumentShowsTwoMessageBoxes()
        Using t As New Indenter
            Dim p = t.Start("-s", "-c:foo")
            Dim first = WindowNamed("^tm4Indenter$")
            Xdotool("key", "--window", first, "Return")
            Dim second = WindowNamed("^tm4Indenter$", first)
            Assert.False(p.HasExited)
            Xdotool("key", "--window", second, "Return")
            Assert.Equal(0, t.Finish(p))
        End Using
    End Sub
End Class
