Imports Xunit

Public Class HelpTests
    <Fact>
    Sub NoArgumentsPrintsTheHelp()
        Using t As New Indenter
            ' With no arguments the run prints the help, which names the -help option, and exits
            ' with code 0.
            Assert.Equal(0, t.Run())
            Assert.Contains("Argument used:", t.Output)
            Assert.Contains("-help", t.Output)
        End Using
    End Sub

    <Fact>
    Sub HelpOptionWithoutFilePrintsHelpThenNoFile()
        Using t As New Indenter
            Assert.Equal(0, t.Run("-h"))
            ' The help text must come before the no-file message.
            Dim help = t.Output.IndexOf("Argument used:")
            Assert.True(help >= 0)
            Assert.True(t.Output.IndexOf("No file to indent") > help)
        End Using
    End Sub
End Class
