Imports System.IO
Imports Xunit

Public Class FormatTests
    ''' <summary>
    ''' Expected results indent the .sqf body with a tab and the nested .hpp classes with four
    ''' spaces per level.
    ''' </summary>
    Const Sqf = "call {" & vbLf & "hint ""a"";" & vbLf & "};" & vbLf
    Const Hpp = "class CfgPatches {" & vbLf & "class Foo {" & vbLf & "units[] = {};" & vbLf & "};" & vbLf & "};" & vbLf

    ''' <summary>Puts a.sqf and sub/b.hpp in the folder, and an xdg-open that records each file it is given.</summary>
    Shared Sub MakeFiles(t As Indenter)
        ' Indenter.Start puts bin first on PATH, so the program reaches this xdg-open script
        ' rather than a system one.
        Directory.CreateDirectory(Path.Combine(t.Folder, "sub"))
        Directory.CreateDirectory(Path.Combine(t.Folder, "bin"))
        File.WriteAllText(Path.Combine(t.Folder, "a.sqf"), Sqf)
        File.WriteAllText(Path.Combine(t.Folder, "sub/b.hpp"), Hpp)
        Dim opener = Path.Combine(t.Folder, "bin/xdg-open")
        ' Each call appends its first argument as one line to the file named opened in the test
        ' folder.
        File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & t.Folder & "/opened""" & vbLf)
        ' The script needs the execute bit to run.
        File.SetUnixFileMode(opener, UnixFileMode.UserRead Or UnixFileMode.UserExecute)
    End Sub

    <Fact>
    Sub EachFileIsFormattedWithItsOwnConfigBackedUpLoggedAndOpened()
        Using t As New Indenter
            MakeFiles(t)
            Dim header = Path.Combine(t.Folder, "sub/b.hpp")
            ' The header goes by full path and a.sqf relative to the working folder.
            Assert.Equal(0, t.Run(header, "a.sqf"))
            Assert.Equal("call {" & vbLf & vbTab & "hint ""a"";" & vbLf & "};" & vbLf, File.ReadAllText(Path.Combine(t.Folder, "a.sqf")))
            Assert.Equal("class CfgPatches {" & vbLf & "    class Foo {" & vbLf & "        units[] = {};" & vbLf & "    };" & vbLf & "};" & vbLf, File.ReadAllText(header))
            Assert.Equal(Text.Encoding.ASCII.GetBytes(Sqf), File.ReadAllBytes(Path.Combine(t.Folder, "a.sqf.raw")))
            Assert.Equal(Text.Encoding.ASCII.GetBytes(Hpp), File.ReadAllBytes(header & ".raw"))
            Assert.Empty(Directory.GetFiles(t.Folder, "*.unc-backup*", SearchOption.AllDirectories))
            Assert.True(File.Exists(Path.Combine(t.Folder, "TM4/TM4_indenter_stdout.rpt")))
            Dim opened = Path.Combine(t.Folder, "opened")
            ' The opener may still be running after the program exits, so this polls up to 100
            ' times at 100 ms, about ten seconds, for both lines.
            For i = 1 To 100
                If File.Exists(opened) AndAlso File.ReadAllLines(opened).Length = 2 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' Sorting by length fixes the order, since the two calls may land either way and the
            ' relative name is the shorter.
            Assert.Equal({"a.sqf", header}, File.ReadAllLines(opened).OrderBy(Function(l) l.Length))
        End Using
    End Sub

    <Fact>
    Sub NoBackupAndNoLogsLeaveNoRawAndNoLog()
        Using t As New Indenter
            MakeFiles(t)
            ' Even with both flags the file is still formatted.
            Assert.Equal(0, t.Run("-nobackup", "-nologs", "a.sqf"))
            Assert.NotEqual(Sqf, File.ReadAllText(Path.Combine(t.Folder, "a.sqf")))
            Assert.False(File.Exists(Path.Combine(t.Folder, "a.sqf.raw")))
            Assert.False(File.Exists(Path.Combine(t.Folder, "TM4/TM4_indenter_stdout.rpt")))
        End Using
    End Sub

    <Fact>
    Sub OtherFileTypeIsLeftUntouched()
        Using t As New Indenter
            Dim txt = Path.Combine(t.Folder, "c.txt")
            File.WriteAllText(txt, Sqf)
            ' A .txt file is left alone, yet the run still exits with code 0.
            Assert.Equal(0, t.Run("c.txt"))
            Assert.Contains("No file to indent", t.Output)
            Assert.Equal(Sqf, File.ReadAllText(txt))
            Assert.False(File.Exists(txt & ".raw"))
        End Using
    End Sub
End Class
