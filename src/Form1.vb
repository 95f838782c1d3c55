' Runs a staged, self-relaunching repair that removes one Windows hotfix and then hides it from
' Windows Update, reporting progress in a text box. On Shown, the form reads its switch. With
' none, it relaunches itself elevated with /1. With /1, it looks for the installed hotfix through
' WMI; if found, it uninstalls it with wusa, adds a per-user Run entry that starts a temp copy
' with /2, and offers a reboot. /2 relaunches elevated with /3, and /3 (like the not-found branch
' of /1) hides the pending update. DelReg runs on every start, and many branches stop the process
' with End instead of returning.
Imports System.Management
Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' Opens the home page in the shell's default browser, and any launch failure is swallowed so a
    ''' click never raises an error.
    ''' </summary>
    Private Sub lb_link_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lb_link.LinkClicked
        ' Strona www
        Dim psi As New ProcessStartInfo
        Try

            With psi
                .UseShellExecute = True
                .FileName = "http://www.northwind-soft.example"
                .WindowStyle = ProcessWindowStyle.Normal
            End With

            Process.Start(psi)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raw command line from Environment.GetCommandLineArgs. Element 0 is the executable path, so a
    ''' bare start gives Length 1 and the stage switch is element 1.
    ''' </summary>
    Dim Args() As String
    ''' <summary>
    ''' Path of the running executable, taken from Args(0), and reused as the relaunch target and
    ''' the source of the temp copy.
    ''' </summary>
    Dim CurFile As String = ""

    Private Sub Form1_shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Dim psi As New ProcessStartInfo
        txt.Text = ""
        txt.AppendText("Northwind Soft 2015.12.09 http://www.northwind-soft.example" & vbCrLf)
        txt.AppendText(vbCrLf)
        txt.AppendText(vbCrLf)
        txt.AppendText("Program naprawiający błędy z eksportem PDF w programie Insert GT" & vbCrLf)
        txt.AppendText("poprzez odinstalowanie poprawki Windows KB3102429" & vbCrLf)
        txt.AppendText(vbCrLf)
        txt.AppendText(vbCrLf)
        Args = System.Environment.GetCommandLineArgs()
        ' usuwa klucz rejestru jesli istnieje
        DelReg()
        ' Repainting and DoEvents show the banner before the blocking work below, which runs on
        ' the UI thread.
        Me.Refresh()
        Application.DoEvents()

        ' Stage dispatch. For example, with Args = {exePath, " /2 "}, Length is 2 and Trim gives
        ' "/2", so StrComp returns 0 only in the second block. A switch matching none of the three
        ' falls through to showing the close button.
        If Args.Length > 0 Then
            CurFile = Args(0)

            If Args.Length > 1 Then

                'bez resetowania
                If StrComp(Args(1).Trim, "/1") = 0 Then
                    ' Tutaj szukamy poprawki
                    ' W przypadku wyszukania zainstalowanej.
                    ' Jeśli jest zainstalowana to informujemy ze trzeba ponownie uruchomić komputer i zainstalować ręcznie bez Windows Update
                    ' a jeśli nie to przechodzimy do ukrywania poprawki
                    FindKBRestart()

                    ' Reached only when FindKBRestart returns, which means no installed hotfix
                    ' matched, because each matching path in it that completes ends the process.
                    txt.AppendText("Nie znaleziono zainstalowanej poprawki." & vbCrLf)

                    txt.AppendText(vbCrLf)

                    ' Nie jest zainstalowana więc trzeba ukryć
                    txt.AppendText("Wyszukuje w aktualizacjach oczekujących, aby ukryć aktualizację." & vbCrLf)
                    txt.AppendText(vbCrLf)
                    Me.Refresh()
                    Application.DoEvents()
                    ' In the normal flow, /1 is reached only through the runas relaunch from the
                    ' no-argument branch, so this search and hide runs elevated.
                    FindKBHide()
                    OtworzStrona()
                    bt_Koniec.Visible = True
                End If

                ' /2 is the switch stored in the Run entry. It skips the installed-hotfix search,
                ' relaunches through runas with /3 and exits.
                If StrComp(Args(1).Trim, "/2") = 0 Then
                    txt.AppendText(vbCrLf & vbCrLf)

                    txt.AppendText("Nastąpi ponowne uruchomienie programu z uprawnieniami administratora" & vbCrLf)

                    ' pozwala na odswieżenie pola tekstowego
                    Me.Refresh()
                    Application.DoEvents()

                    With psi
                        .UseShellExecute = True
                        .FileName = CurFile
                        .Arguments = "/3"
                        .WindowStyle = ProcessWindowStyle.Normal
                        .Verb = "runas" ' administracyjnie
                    End With
                    Try
                        ' If the elevation prompt is declined, Process.Start throws and the
                        ' message is shown, and End still terminates this instance.
                        Process.Start(psi)

                    Catch ex As Exception

                        MsgBox("Problem z ponownym uruchomieniem programu....", MsgBoxStyle.Critical, "Informacja")
                    End Try
                    End

                End If

                ' bez resetowania
                If StrComp(Args(1).Trim, "/3") = 0 Then
                    ' nie ma co znajdowac, tylko ukryc
                    FindKBHide()
                    OtworzStrona()
                    bt_Koniec.Visible = True
                End If

            Else

                ' No switch means a first start: the program relaunches itself through runas with
                ' /1 and this instance ends, so the real work happens in the elevated copy.
                txt.AppendText(vbCrLf & vbCrLf)

                txt.AppendText("Nastąpi ponowne uruchomienie programu z uprawnieniami administratora" & vbCrLf)

                ' pozwala na odswieżenie pola tekstowego
                Me.Refresh()
                Application.DoEvents()

                With psi
                    .UseShellExecute = True
                    .FileName = CurFile
                    .Arguments = "/1"
                    .WindowStyle = ProcessWindowStyle.Normal
                    .Verb = "runas" ' administracyjnie
                End With
                Try
                    Process.Start(psi)
                Catch ex As Exception

                    MsgBox("Problem z ponownym uruchomieniem programu..", MsgBoxStyle.Critical, "Informacja")
                End Try
                End
            End If
        End If

        ' Also reached for an unrecognised switch, where showing the close button is the only
        ' visible outcome.
        bt_Koniec.Visible = True

    End Sub


    ''' <summary>
    ''' Removes the self-restart value from the current user's Run key so the continuation starts
    ''' only once after the reboot that FindKBRestart offers. CheckRegKey only shows that the Run
    ''' key exists; if the value is absent, DeleteValue throws and the empty Catch absorbs it.
    ''' </summary>
    Private Sub DelReg()
        Dim regkey As RegistryKey

        Try
            ' jeśli istnieje, usuwam klucz uruchamiania programu po restarcie komputera, aby się nie uruchamialo ponownie
            If CheckRegKey(False, "Software\Microsoft\Windows\CurrentVersion\Run") Then
                regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                regkey.DeleteValue("GET IT KB Uninstall")
                regkey.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the solutions page after the hiding step, and launch failures are ignored.
    ''' </summary>
    Private Sub OtworzStrona()
        Dim psi As New ProcessStartInfo
        Try

            With psi
                .UseShellExecute = True
                .FileName = "http://www.northwind-soft.example/index.php/rozwiazania-wlasne"
                .WindowStyle = ProcessWindowStyle.Normal
            End With

            Process.Start(psi)

        Catch ex As Exception

        End Try
    End Sub


    Private Sub FindKBHide()
        Dim Wu
        Dim WuRes As Object
        Dim SearchRes
        Dim updt

        ' Uses the Windows Update Agent COM session through late binding, so members such as
        ' updates, item and title are resolved at run time.
        Wu = CreateObject("Microsoft.Update.Session")
        WuRes = Wu.CreateUpdateSearcher
        txt.AppendText("Wyszukuje aktualizacje gotowe do pobrania/zainstalowania na komputerze" & vbCrLf)
        txt.AppendText("Może to potrwać dłuższą chwilę...." & vbCrLf)
        txt.AppendText("Proszę cierpliwie czekać może to trwać parę minut...." & vbCrLf)
        Me.Refresh()
        Application.DoEvents()
        Try
            ' The criteria list updates that are not installed, are software and are not already
            ' hidden. The call blocks the UI thread, which is why the form refreshes just before
            ' it.
            SearchRes = WuRes.Search("IsInstalled=0 and Type='Software' and IsHidden=0")
        Catch ex As Exception
            ' Bez sieci lub przy zatrzymanej usłudze Windows Update wyszukiwanie się nie udaje
            MsgBox("Problem z wyszukiwaniem aktualizacji. Poprawka KB3102429 nie została ukryta.", MsgBoxStyle.Critical, "Informacja")
            Exit Sub
        End Try
        txt.AppendText("Zakończono wyszukiwanie" & vbCrLf)
        Me.Refresh()
        Application.DoEvents()

        ' With zero results the range is 0 to -1 and the body never runs. Otherwise only the first
        ' title containing the hotfix number is hidden before returning, and no match reaches the
        ' not-found message.
        For i As Integer = 0 To SearchRes.updates.count - 1

            updt = SearchRes.updates.item(i)
            If updt.title.ToString.Contains("KB3102429") Then
                ' ukrywamy po nalezna aktualizacje
                updt.IsHidden = True
                txt.AppendText("Aktualizacja KB3102429 została ukryta" & vbCrLf)
                txt.AppendText(vbCrLf)
                txt.AppendText("Koniec działania programu." & vbCrLf)
                ' Powiadomienie o ukryciu i zakonczeniu pracy
                MsgBox("Aktualizacja KB3102429 została ukryta" & vbCrLf & vbCrLf & "Koniec działania programu.")
                Exit Sub
            End If
        Next
        MsgBox("Nie znaleziono poprawki do ukrycia")

    End Sub

    ''' <summary>
    ''' Queries installed hotfixes through WMI's Win32_QuickFixEngineering. On a match the user
    ''' confirms, it uninstalls the hotfix silently with wusa, sets up the post-reboot continuation
    ''' and offers a restart. It returns normally only when no HotFixID contains the number.
    ''' </summary>
    Private Sub FindKBRestart()
        Dim psi As New ProcessStartInfo
        Dim proc As New Process
        ' True when the automatic continuation could not be set up, and it picks the wording of
        ' the reboot prompt.
        Dim ProgHide As Boolean
        Dim CurFilePlik As String = ""

        ' Poszukuje zainstalowanych
        If Args.Length > 0 Then
            ' File name part only; an empty result skips the temp copy and the Run registration
            ' below.
            CurFilePlik = IO.Path.GetFileName(CurFile)
        End If
        ' Tutaj szukamy poprawki
        ' W przypadku wyszukania zainstalowanej.
        ' Jeśli jest zainstalowana to informujemy ze trzeba ponownie uruchomić komputer i zainstalować ręcznie bez Windows Update

        ' tutaj algorytm poszukiwania
        txt.AppendText("Wyszukuje aktualizacje zainstalowane na komputerze" & vbCrLf)
        txt.AppendText("Może to potrwać dłuższą chwilę...." & vbCrLf)
        Me.Refresh()
        Application.DoEvents()
        Dim query = New WqlObjectQuery("SELECT HotFixID FROM Win32_QuickFixEngineering")
        Dim key As RegistryKey
        Dim searcher As New ManagementObjectSearcher(query)
        Dim e As ManagementBaseObject

        Me.Refresh()
        Application.DoEvents()

        Dim TempFilePath As String
        For Each e In searcher.Get()
            ' Matching uses Contains rather than equality, so any HotFixID that embeds the number
            ' counts.
            If e("HotFixID").ToString().Contains("KB3102429") Then


                txt.AppendText("Zakończono wyszukiwanie" & vbCrLf)

                txt.AppendText("Znaleziono problematyczną poprawkę Windows" & vbCrLf)

                Me.Refresh()
                Application.DoEvents()

                ' Answering No ends the program without uninstalling anything.
                If MsgBox("Znaleziono aktualizację na komputerze do odinstalowania: " & vbCrLf & e("HotFixID").ToString & vbCrLf & vbCrLf & "Po odinstalowaniu poprawki trzeba będzie zrestartować komputer. Czy kontynuować ?", vbYesNo + vbQuestion, "Pytanie") = vbYes Then
                    With psi
                        .UseShellExecute = True
                        .FileName = System.IO.Path.Combine(Environment.SystemDirectory, "wusa.exe")
                        ' A quiet uninstall with no automatic restart lets this program ask about
                        ' the reboot itself.
                        .Arguments = "/uninstall /kb:3102429 /norestart /quiet" 'trzeba go uruchomić z opcjami
                        .WindowStyle = ProcessWindowStyle.Normal
                        .Verb = "runas" ' administracyjnie
                    End With

                    txt.AppendText("Odinstalowuję poprawkę Windows" & vbCrLf)

                    proc = Process.Start(psi)
                    ' Blocks until wusa exits, so the continuation is registered only after the
                    ' uninstall has run.
                    proc.WaitForExit()

                    ' Assumes failure until the Run value is written.
                    ProgHide = True
                    ' Dodaje auto powtórne uruchomienie programu z kolejnym parametrem

                    If Not String.IsNullOrEmpty(CurFile) AndAlso Not String.IsNullOrEmpty(CurFilePlik) Then
                        ' The program copies itself under a fixed name to the temp folder,
                        ' overwriting any earlier copy. The Run value then starts that copy with
                        ' /2 at the next logon.
                        TempFilePath = System.IO.Path.GetTempPath()
                        Try
                            ' Najpierw trzeba plik skopiować gdzie indziej

                            IO.File.Copy(CurFile, IO.Path.Combine(TempFilePath, "NaprawPDFInsertGT.EXE"), True)

                            ' skopiowany, pora na ustawienie auto

                            If CheckRegKey(False, "Software\Microsoft\Windows\CurrentVersion\Run") Then
                                key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                                key.SetValue("GET IT KB Uninstall", System.IO.Path.Combine(TempFilePath, "NaprawPDFInsertGT.EXE") & " /2")
                                key.Close()
                                ' The continuation is registered, so the prompt says work resumes
                                ' after the restart.
                                ProgHide = False
                            End If
                        Catch ex As Exception
                            ' A copy or registry failure falls back to asking the user for a
                            ' manual start.
                            ProgHide = True
                        End Try
                    End If
                    ' IIf evaluates both texts and picks one according to ProgHide.
                    If MsgBox("Po tej operacji komputer powinien zostać zrestartowany" & vbCrLf & vbCrLf & IIf(ProgHide = True, "Nie udało ustawić automatycznego, ponownego uruchomienia programu po odinstalowaniu poprawki. Proszę uruchomić ręcznie program NaprawPDFInsertGT.exe", "Po restarcie komputera program będzie kontynuował pracę. W razie problemów można kolejny etap uruchomić ręcznie, poprzez wywołanie NaprawPDFInsertGT.exe ") & vbCrLf & vbCrLf & "Czy uruchomić ponownie komputer ?" _
                        , vbYesNo + vbQuestion, "Pytanie") = vbYes Then
                        With psi
                            .UseShellExecute = True
                            .FileName = "cmd"
                            ' Restarts immediately through shutdown -r with a zero-second delay,
                            ' and End then stops this instance.
                            .Arguments = "/c shutdown -r -t 00" 'trzeba go uruchomić z opcjami
                            .WindowStyle = ProcessWindowStyle.Normal
                        End With
                        Process.Start(psi)
                        End
                    Else
                        MsgBox("Proszę zrestartować komputer ręcznie")
                        End
                    End If

                Else
                    End
                End If
            End If
        Next


        txt.AppendText("Zakończono wyszukiwanie" & vbCrLf & vbCrLf)
        Me.Refresh()
        Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Returns True when the named subkey of HKLM or HKCU opens for reading. OpenSubKey returns
    ''' Nothing for a missing key, so GetValue then throws and the Catch leaves the result False.
    ''' The probed value need not exist, because GetValue falls back to its default.
    ''' </summary>
    Public Function CheckRegKey(ByVal RegHKLM As Boolean, ByVal KeyName As String) As Boolean
        Dim regkey As RegistryKey
        Dim ExistRegKey As Boolean = False
        Try

            If RegHKLM Then
                ' Dostęp do kluczy maszyny
                regkey = Registry.LocalMachine.OpenSubKey(KeyName, False)
            Else
                ' Do kluczy użytkownika
                regkey = Registry.CurrentUser.OpenSubKey(KeyName, False)
            End If
            ' Jeśli nie ma takiego klucza to zwraca 
            regkey.GetValue("Wartosc", "brak")
            regkey.Close()
            ExistRegKey = True
        Catch ex As Exception

        End Try
        CheckRegKey = ExistRegKey

    End Function

    ''' <summary>
    ''' End stops the whole process at once, without raising the form's closing events.
    ''' </summary>
    Private Sub bt_Koniec_Click(sender As Object, e As EventArgs) Handles bt_Koniec.Click
        End
    End Sub
End Class
