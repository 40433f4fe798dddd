' Reformats source files by running the uncrustify executable on each file path given on the
' command line. hasOptions reads the arguments in one pass. Existing file paths get a config
' chosen by extension and are queued, while other arguments set module-level flags. After that
' loop, startLog prints a context banner unless logging is off. Each queued file is then
' optionally copied to a .raw backup, formatted in place, and its output appended to a log in the
' temp directory; leftover backup files are removed and the result is opened with the shell. With
' no arguments, only the help text is shown.
Imports System
Imports System.Windows.Forms
Imports System.IO
Imports System.Diagnostics
Imports System.Linq
Imports System.Console
Imports poseidon

Module Main

        'GLOBAL context configs
    Private uncrustifyDirectory As String = (My.Application.Info.DirectoryPath & "\Data\Packages\Bin\uncrustify\").Replace("\"c, IO.Path.DirectorySeparatorChar)
    Private uncrustifyExe As String = "uncrustify.exe"
    Private uncrustifyExePath As String = uncrustifyDirectory & uncrustifyExe
    Private exeFile As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe"

    Private configPath = My.Application.Info.DirectoryPath & "\Data\Packages\Bin\libs\configs\"
    Private cfgExtension = ".cfg"
    ''' <summary>
    ''' These labels are only printed in the startLog banner; the tag after the file name is printed
    ''' as written.
    ''' </summary>
    Private cfgSQF As String = "BI_f_sqf" + cfgExtension + " <READY>"
    Private cfgCPP As String = "BI_f_cfg" + cfgExtension + " <READY>"
    Private cfgEXT As String = "BI_f_ext" + cfgExtension + " <UNK>"
    Private cfgXML As String = "BI_f_xml" + cfgExtension + " <UNK>"
    Private cfgxmltkom As String = "BI_tkom_xml" + cfgExtension + " <UNK>"
    Private cfgcgcpp As String = "BI_cg_cpp" + cfgExtension + " <UNK>"

    Private argList As String = " "
    Private argBackup As Boolean = True
    Private noLogs As Boolean = False
    ''' <summary>
    ''' Holds the most recently selected config name. During parsing it carries over from one
    ''' argument to the next; the formatting loop resets it per file from fileConfig.
    ''' </summary>
    Private uncrustifyConfig As String = "BI_f_script.cfg"
    Private silent As Boolean = False
    Private logOutput As Boolean = False
    Dim tempDirectory As String = My.Computer.FileSystem.SpecialDirectories.Temp
        Private logFile As String = tempDirectory & "\TM4\" & "TM4_indenter_stdout.rpt"
        Private logDirectory As String = tempDirectory & "\TM4"

    ''' <summary>
    ''' Grows by one slot per queued file through Array.Resize. A path given twice is queued and
    ''' formatted twice, while fileConfig keeps one entry per path.
    ''' </summary>
    Private fileList() As String = {}
    ''' <summary>
    ''' Keyed by the argument text exactly as typed; a later write for the same path replaces the
    ''' earlier config.
    ''' </summary>
    Private fileConfig As New Dictionary(Of String, String)

    Public Sub Main()
        If (Not My.Computer.FileSystem.DirectoryExists(logDirectory)) Then
            My.Computer.FileSystem.CreateDirectory(logDirectory)
        End If
        ' Debug output starts enabled; startLog switches it off when -nologs was given.
        poseidon.env.vars.trivialDebug = True

        ' CommandLineArgs excludes the executable name, so zero means nothing was passed.
        If My.Application.CommandLineArgs.Count = 0 Then
            'do nothing but showHelp()
            noOption()
        Else
            hasOptions()
        End If
    End Sub
    Sub noOption()
        Console.Title = ("stdout " & My.Application.Info.AssemblyName.ToUpper & " using poseidon.dll")
        showHelp()
    End Sub
    Sub hasOptions()
        For Each argument As String In My.Application.CommandLineArgs
            argList += argument
            diag.write(argument, "INFO", False)
            ' Reset for every argument, so setting it in the option branches does not carry over
            ' to the next argument.
            Dim BypassFileType As Boolean = False
            If My.Computer.FileSystem.FileExists(argument) = True Then
                Dim fInfo As IO.FileInfo
                fInfo = New IO.FileInfo(argument)

                If BypassFileType = False Then
                    If fInfo.Extension = ".cpp" Or fInfo.Extension = ".hpp" Or fInfo.Extension = ".cfg" Or fInfo.Extension = ".h" And BypassFileType = False Then
                        BypassFileType = True
                        uncrustifyConfig = "BI_f_cpp.cfg"
                    End If
                    If fInfo.Extension = ".sqf" And BypassFileType = False Then
                        BypassFileType = True
                        uncrustifyConfig = "BI_f_script.cfg"
                    End If

                    diag.write("config selected: " & uncrustifyConfig, "INFO", False)
                    ' Recorded for every existing file. A file whose extension matched neither
                    ' test keeps whatever config was last selected, but it is never queued.
                    fileConfig(argument) = uncrustifyConfig
                End If

                If BypassFileType = True Then
                    ' A file is queued only when its extension and the selected config agree.
                    If (fInfo.Extension = ".cpp" Or fInfo.Extension = ".hpp" Or fInfo.Extension = ".cfg" Or fInfo.Extension = ".h") AndAlso uncrustifyConfig = "BI_f_cpp.cfg" Then
                        Array.Resize(fileList, fileList.Length + 1)
                        fileList(fileList.Length - 1) = argument
                    End If

                    If fInfo.Extension = ".sqf" AndAlso uncrustifyConfig = "BI_f_script.cfg" Then
                        Array.Resize(fileList, fileList.Length + 1)
                        fileList(fileList.Length - 1) = argument
                    End If
                End If
            Else

                ' Options are compared in lower case, so "-NoBackup" also works.
                If argument.ToLower = "-nobackup" Then
                    argBackup = False

                ElseIf argument.ToLower = "-help" Or argument.ToLower = "-h" Then
                        ' Help is shown mid-parse and waits for a key, after which parsing
                        ' continues with the next argument.
                        showHelp()
                    ElseIf argument.ToLower = "-nologs" Then
                        noLogs = True
                ElseIf argument.ToLower = "-script" Then
                    BypassFileType = True
                    uncrustifyConfig = "BI_f_script.cfg"

                ElseIf argument.ToLower = "config" Then
                    BypassFileType = True
                    uncrustifyConfig = "BI_f_cpp.cfg"

                ElseIf argument.ToLower = "-silent" Or argument.ToLower = "-s" Then
                    silent = True
                ElseIf argument.ToLower = "-logoutput" Then
                    logOutput = True
                ElseIf argument.ToLower = "-info" Then
                    ' The dialog is modal, so parsing pauses until it is closed.
                    showInfo()
                ElseIf argument.IndexOf("-c:") >= 0 Then
                    Dim optionParts As Array = argument.ToLower.Split(New Char() {":"c})
                    MsgBox(argument)
                    MsgBox(optionParts.ToString)

                Else

                End If
            End If
        Next
        ' Runs once the arguments are read, so -nologs turns the banner and debug output off.
        startLog()

        ' By this point the banner has already been printed; an empty queue only produces the
        ' warning and the exit notice.
        If fileList.Count = 0 Then
            diag.write("No file to indent", "WARNING", False)
            diag.write("Exit " & My.Application.Info.AssemblyName, "SYSTEM", False)
        Else

            ' Each file is formatted with the config selected for it.
            For Each fileA As String In fileList
                ' Reloaded per file because the module variable still holds the last value set
                ' during parsing.
                uncrustifyConfig = fileConfig(fileA)
                If argBackup = True Then     'Backup source
                    ' The copy overwrites any earlier .raw file.
                    My.Computer.FileSystem.CopyFile(fileA, fileA & ".raw", True)
                End If

                diag.write("config := " & uncrustifyConfig & " file := """ & fileA & """ output := """ & fileA & """", "SYSTEM", False)
                Dim theFileInfo As IO.FileInfo = New IO.FileInfo(fileA)
                Dim programUncrustify As New Process
                programUncrustify.StartInfo.FileName = uncrustifyExePath
                diag.write(" DO NOT STOP / EXIT [WARNING]", "WARNING", False)
                diag.write(fileA & " [WIP]", "SYSTEM", False)
                ' Input and output are the same path, so the file is rewritten in place, and the
                ' config is looked up in the uncrustify directory. Example: for "C:\m\a.sqf" the
                ' arguments become -c "...uncrustify\BI_f_script.cfg" -f "C:\m\a.sqf" -o
                ' "C:\m\a.sqf".
                programUncrustify.StartInfo.Arguments = " -c """ & uncrustifyDirectory & uncrustifyConfig & """ -f """ & theFileInfo.FullName & """ -o """ & theFileInfo.FullName & """"
                programUncrustify.StartInfo.WorkingDirectory = uncrustifyDirectory
                programUncrustify.StartInfo.UseShellExecute = False
                ' Redirection requires UseShellExecute to be False; the captured output is logged
                ' below.
                programUncrustify.StartInfo.RedirectStandardOutput = True
                programUncrustify.Start()
                diag.write(fileA & " [OK]", "SYSTEM", False)
                programUncrustify.WaitForExit()

                ' Read only after the process has exited, then echoed to the console.
                Dim uncrustifyOutput As String = programUncrustify.StandardOutput.ReadToEnd()
                programUncrustify.Dispose()
                diag.write(uncrustifyOutput, "", False)
                diag.write(theFileInfo.Name & ":", "INFO", False)
                ' The checksum side file is echoed and then deleted, and the ".unc-backup~" copy
                ' is removed next, so only the ".raw" backup remains.
                If My.Computer.FileSystem.FileExists(fileA & ".unc-backup.md5~") = True Then
                    diag.write(My.Computer.FileSystem.ReadAllText(fileA & ".unc-backup.md5~", System.Text.Encoding.UTF8), "INFO", False)
                    My.Computer.FileSystem.DeleteFile(fileA & ".unc-backup.md5~")
                End If

                If My.Computer.FileSystem.FileExists(fileA & ".unc-backup~") = True Then
                    My.Computer.FileSystem.DeleteFile(fileA & ".unc-backup~")
                End If
                If noLogs = False Then
                    ' Appended rather than replaced, so the log accumulates across files and runs.
                    My.Computer.FileSystem.WriteAllText(logFile, uncrustifyOutput, True)
                End If
                ' Opens the formatted file with whatever program the shell associates with its
                ' extension: through xdg-open on Unix.
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    ' Process.Start can return Nothing when no new process is started; the
                    ' null-conditional call skips Dispose in that case.
                    Process.Start("xdg-open", """" & fileA & """")?.Dispose()
                Else
                    Process.Start(fileA)?.Dispose()
                End If
            Next

            ' Without -silent the window waits for a key before closing.
            If silent = False Then
                diag.write("-----------------------", "", False)
                diag.write("Press ENTER To continue", "", False)
                Console.ReadKey()
            End If
        End If
    End Sub
    Sub startLog()
        ' With -nologs, the banner and poseidon.diag.Load are skipped, but diag.write calls still
        ' follow during formatting.
        If noLogs = True Then
            poseidon.env.vars.trivialDebug = False
        Else
            Console.ResetColor()
            poseidon.diag.Load()
            Console.Title = ("stdout " & My.Application.Info.AssemblyName.ToUpper & " using poseidon.dll")

            diag.write("== Context info ==", "NONE", False)
            diag.write("Path: " & vbNewLine & vbTab & uncrustifyDirectory, "NONE", False)
            diag.write("Config SQF (A3): " & vbTab & cfgSQF, "INFO", False)
            diag.write("Config CPP (A3): " & vbTab & cfgCPP, "INFO", False)
            diag.write("Config EXT (A3): " & vbTab & cfgEXT, "INFO", False)
            diag.write("Config XML (A3): " & vbTab & cfgXML, "INFO", False)
            diag.write("Config CPP (CG): " & vbTab & cfgcgcpp, "INFO", False)
            diag.write("Config XML (TKOM): " & vbTab & cfgxmltkom, "INFO", False)
            diag.write("== Context info ==", "NONE", False)
        End If
    End Sub


    ''' <summary>
    ''' Waits for a key so the help stays visible when the console was opened just for this run.
    ''' </summary>
    Sub showHelp()
        diag.write("Argument used:", "", False)
        diag.write(vbTab & "-help" & vbTab & "Show this output", "", False)
        diag.write("-----------------------", "", False)
        diag.write("Press ENTER To continue", "", False)
        Console.ReadKey()
    End Sub
    Sub showInfo()
        My.Forms.infoBox.ShowDialog()
    End Sub
End Module
