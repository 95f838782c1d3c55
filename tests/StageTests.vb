Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Each test runs the built program as a user would: under mono on the display that xvfb-run gives
''' the test run, with its own HOME (Mono's registry, ~/.windows) and TMPDIR, stubs/ first on PATH,
''' and its message boxes answered by pressing their buttons with xdotool. The tests of one class
''' run one at a time, as a search by window name sees every window on the display.
''' </summary>
Public Class StageTests
    Implements IDisposable

    ''' <summary>
    ''' Runs the built program through its stages (no argument, /1, /2 and /3) and checks what each
    ''' leaves behind: the update list, the Run value in Mono's registry, the restart log and the
    ''' processes still running. Most tests first seed the update list, and sometimes the Run key,
    ''' then Start the program, answer its dialogs with Press in the order they appear, and end with
    ''' WaitEnded. All state lives under Home, which Dispose deletes after killing leftover copies
    ''' of the program. The four list lines use the update list's "KB id|state|title" form; the
    ''' first three differ only in state, and Other is a second KB that must stay untouched.
    ''' </summary>
    Private Const FormTitle = "Napraw problem Eksportu PDF dla Insert GT"
    Private Const Installed = "KB3102429|installed|Aktualizacja (KB3102429)"
    Private Const Available = "KB3102429|available|Aktualizacja (KB3102429)"
    Private Const Hidden = "KB3102429|hidden|Aktualizacja (KB3102429)"
    Private Const Other = "KB3035583|available|Aktualizacja (KB3035583)"

    ''' <summary>
    ''' Walks up from the test binaries to the folder that holds run.sh; the build output and the
    ''' stubs folder are found from there.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Private Shared ReadOnly Output As String = Path.Combine(Root, "src", "bin", "Debug", "net48")
    Private Shared ReadOnly Exe As String = Path.Combine(Output, "NaprawPDFInsertGT.exe")
    ''' <summary>
    ''' Made anew for each test instance, so each test gets its own HOME, registry and update list.
    ''' </summary>
    Private ReadOnly Home As String = Directory.CreateTempSubdirectory("naprawpdf-").FullName
    Private ReadOnly Temp As String = Path.Combine(Home, "tmp")
    ''' <summary>
    ''' The path where stage 1 is expected to copy the program under TMPDIR; its upper-case
    ''' extension is why Dispose's pattern accepts both spellings.
    ''' </summary>
    Private ReadOnly Copy As String = Path.Combine(Temp, "NaprawPDFInsertGT.EXE")
    ''' <summary>
    ''' Values of this key are kept in values.xml inside the folder, as RunValue and the stage 2
    ''' test read and write them.
    ''' </summary>
    Private ReadOnly RunKey As String = Path.Combine(Home, ".mono", "registry", "CurrentUser", "software", "microsoft", "windows", "currentversion", "run")
    Private ReadOnly ListFile As String = Path.Combine(Home, ".windows", "updates.txt")
    Private ReadOnly RestartLog As String = Path.Combine(Home, ".windows", "restart.log")

    Public Sub New()
        Directory.CreateDirectory(Temp)
        Directory.CreateDirectory(Path.GetDirectoryName(ListFile))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills copies still running after a failed test, whose windows a later test's search by
        ' name would otherwise find.
        Process.Start("pkill", "-f NaprawPDFInsertGT\.(exe|EXE)").WaitForExit()
        Directory.Delete(Home, True)
    End Sub

    <Fact>
    Public Sub StartWithoutArgumentHandsOverToStage1WhichHidesTheUpdate()
        WriteList(Available)
        Start(Exe)
        Press("OK")
        ' The whole command line must match, so this shows the first run started a second process
        ' with /1, which hid the update before its form is closed.
        AssertRunning(Exe & " /1")
        Assert.Equal({Hidden}, File.ReadAllLines(ListFile))
        Press("&Zamknij")
        WaitEnded()
    End Sub

    <Fact>
    Public Sub Stage1UninstallsTheUpdateSchedulesStage2AndRestarts()
        ' Only KB3102429 should flip to available; Other stays as it was.
        WriteList(Installed, Other)
        Directory.CreateDirectory(RunKey)
        Start(Exe, "/1")
        ' The first Yes agrees to the uninstall, the second to the restart.
        Press("Yes")
        Press("Yes")
        WaitEnded()
        Assert.Equal({Available, Other}, File.ReadAllLines(ListFile))
        Assert.Equal(Copy & " /2", RunValue())
        Assert.True(File.Exists(Copy))
        ' The shutdown stub writes this log, possibly after the form has closed, hence the wait.
        WaitUntil(Function() File.Exists(RestartLog), "restart.log")
        Assert.Equal("shutdown -r -t 00", File.ReadAllText(RestartLog).Trim())
    End Sub

    <Fact>
    Public Sub Stage2RemovesTheRunValueAndStage3HidesTheUpdate()
        WriteList(Available)
        File.Copy(Exe, Copy)
        Directory.CreateDirectory(RunKey)
        ' Seeds the Run value as stage 1 would leave it, so stage 2 has something to remove.
        File.WriteAllText(Path.Combine(RunKey, "values.xml"), $"<values><value name=""GET IT KB Uninstall"" type=""string"">{Copy} /2</value></values>")
        Start(Copy, "/2")
        Press("OK")
        AssertRunning(Copy & " /3")
        Assert.Null(RunValue())
        Assert.Equal({Hidden}, File.ReadAllLines(ListFile))
        Press("&Zamknij")
        WaitEnded()
    End Sub

    <Fact>
    Public Sub Stage3HidesTheAvailableUpdate()
        WriteList(Other, Available)
        Start(Exe, "/3")
        Press("OK")
        Assert.Equal({Other, Hidden}, File.ReadAllLines(ListFile))
        Press("&Zamknij")
        WaitEnded()
    End Sub

    <Fact>
    Public Sub Stage3ReportsAFailedSearchAndStaysOpen()
        ' No update list: the update search fails.
        Start(Exe, "/3")
        ' Waits for the error dialog itself, so the OK pressed next belongs to it.
        WaitUntil(Function() Windows("Informacja").Length > 0, "window Informacja")
        Press("OK")
        Press("&Zamknij")
        WaitEnded()
    End Sub

    <Fact>
    Public Sub Stage1EndsWhenTheUninstallIsDeclined()
        WriteList(Installed)
        Directory.CreateDirectory(RunKey)
        Start(Exe, "/1")
        Press("No")
        WaitEnded()
        ' Declining leaves the list and the Run key untouched.
        Assert.Equal({Installed}, File.ReadAllLines(ListFile))
        Assert.Null(RunValue())
    End Sub

    <Fact>
    Public Sub Stage1AsksForAManualRestartWhenTheRestartIsDeclined()
        WriteList(Installed)
        Directory.CreateDirectory(RunKey)
        Start(Exe, "/1")
        Press("Yes")
        ' No to the restart, then OK on the message asking for a manual restart.
        Press("No")
        Press("OK")
        WaitEnded()
        Assert.False(File.Exists(RestartLog))
    End Sub

    <Fact>
    Public Sub Stage1WithoutTheRunKeyWritesNoRunValueButStillAsksToRestart()
        WriteList(Installed)
        Start(Exe, "/1")
        Press("Yes")
        Press("Yes")
        WaitEnded()
        WaitUntil(Function() File.Exists(RestartLog), "restart.log")
        ' Without the key folder no values.xml is written, yet the restart still happens.
        Assert.Null(RunValue())
    End Sub

    <Fact>
    Public Sub Stage3WithNothingToHideLeavesTheListAlone()
        ' Other is available too, but only KB3102429 is ever hidden, so nothing changes here.
        WriteList(Hidden, Other)
        Start(Exe, "/3")
        Press("OK")
        Assert.Equal({Hidden, Other}, File.ReadAllLines(ListFile))
        Press("&Zamknij")
        WaitEnded()
    End Sub

    Private Shared Function FindRoot(folder As String) As String
        Do Until File.Exists(Path.Combine(folder, "run.sh"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function

    Private Sub WriteList(ParamArray updates As String())
        File.WriteAllLines(ListFile, updates)
    End Sub

    Private Function RunValue() As String
        Dim values = Path.Combine(RunKey, "values.xml")
        If Not File.Exists(values) Then Return Nothing
        ' Nothing when the file or the named value is missing.
        Return XDocument.Load(values).Root.Elements("value").FirstOrDefault(Function(v) v.@name = "GET IT KB Uninstall")?.Value
    End Function

    Private Sub Start(program As String, ParamArray args As String())
        Dim psi As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.ArgumentList.Add(program)
        For Each arg In args
            psi.ArgumentList.Add(arg)
        Next
        psi.Environment("HOME") = Home
        psi.Environment("TMPDIR") = Temp
        ' Commands the program starts, such as shutdown, are looked up in stubs first; MONO_PATH
        ' lets the copy under Temp load assemblies from the build output.
        psi.Environment("PATH") = Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        psi.Environment("MONO_PATH") = Output
        ' Its output, and that of the copies it starts, is read and dropped: a full pipe would stop them.
        Dim started = Process.Start(psi)
        started.BeginOutputReadLine()
        started.BeginErrorReadLine()
    End Sub

    Private Shared Function Windows(name As String) As String()
        Dim psi As New ProcessStartInfo("xdotool") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Anchoring the name makes the search match whole window names only.
        For Each arg In {"search", "--onlyvisible", "--name", "^" & name & "$"}
            psi.ArgumentList.Add(arg)
        Next
        Using xdotool = Process.Start(psi)
            Dim found = xdotool.StandardOutput.ReadToEnd()
            xdotool.WaitForExit()
            Return found.Split(vbLf, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Private Shared Sub AssertRunning(commandLine As String)
        ' With -x and -f, pgrep matches the whole command line; the pattern allows any mono
        ' launcher path in front. Exit code 0 means at least one match.
        Dim pgrep = Process.Start("pgrep", {"-xf", "\S*mono\S* " & commandLine})
        pgrep.WaitForExit()
        Assert.Equal(0, pgrep.ExitCode)
    End Sub

    ' Clicks the button of the window with that name, then waits until that window is gone.
    Private Shared Sub Press(button As String)
        Dim window As String = Nothing
        WaitUntil(Function()
                      ' Dialog buttons are found as windows named by their caption; the first
                      ' match is taken.
                      window = Windows(button).FirstOrDefault()
                      Return window IsNot Nothing
                  End Function, "window " & button)
        Process.Start("xdotool", $"mousemove --window {window} 5 5 click 1").WaitForExit()
        ' Waiting for that window id to vanish keeps the next Press from finding the same button
        ' again.
        WaitUntil(Function() Not Windows(button).Contains(window), "closing " & button)
    End Sub

    ' The program has ended when no form of it is left on the display.
    Private Shared Sub WaitEnded()
        WaitUntil(Function() Windows(FormTitle).Length = 0, "end of the program")
    End Sub

    Private Shared Sub WaitUntil(condition As Func(Of Boolean), what As String)
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            ' Polls every 100 ms and gives up after 60 seconds, naming what it waited for.
            If watch.Elapsed > TimeSpan.FromSeconds(60) Then Throw New TimeoutException("Waited for " & what)
            Thread.Sleep(100)
        Loop
    End Sub
End Class
