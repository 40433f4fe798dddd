' Stand-in for poseidon.dll, the maker's console logger, which can't be had here.
' It holds only the members that tm4Indenter calls.

Namespace env
    Public Class vars
        ''' <summary>While True, diag.write prints; while False, it prints nothing.</summary>
        Public Shared trivialDebug As Boolean
    End Class
End Namespace

Public Class diag
    ''' <summary>The console needs no setting up.</summary>
    Public Shared Sub Load()
    End Sub

    ''' <summary>Prints one line, "[LEVEL] text", or the bare text when level is empty.</summary>
    Public Shared Sub write(text As String, level As String, flag As Boolean)
        If Not env.vars.trivialDebug Then Return
        If level = "" Then
            Console.WriteLine(text)
        Else
            Console.WriteLine("[" & level & "] " & text)
        End If
    End Sub
End Class
