Imports System.IO

''' <summary>Runs the built tm4Indenter.exe under mono as a user does, in a temporary folder.</summary>
Public Class Indenter
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("tm4test").FullName
    Public Output As String

    Public Shared ReadOnly Exe As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory,
        "../../../../src/bin/Debug/net48/tm4Indenter.exe"))

    ''' <summary>Starts the program with TMPDIR in Folder, bin/ of Folder first on PATH and standard input closed.</summary>
    Public Function Start(ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono") With {.WorkingDirectory = Folder,
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Exe)
        For Each a In args
            info.ArgumentList.Add(a)
        Next
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("TMPDIR") = Folder
        info.Environment("PATH") = Path.Combine(Folder, "bin") & ":" & Environment.GetEnvironmentVariable("PATH")
        Dim p = Process.Start(info)
        p.StandardInput.Close()
        Return p
    End Function

    ''' <summary>Runs the program to its end and returns its exit code; Output holds what it printed.</summary>
    Public Function Run(ParamArray args As String()) As Integer
        Return Finish(Start(args))
    End Function

    ''' <summary>Waits a minute at most for the program to end and returns its exit code; Output holds what it printed.</summary>
    Public Function Finish(p As Process) As Integer
        If Not p.WaitForExit(60000) Then p.Kill(True) : p.WaitForExit()
        Output = p.StandardOutput.ReadToEnd()
        Return p.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
