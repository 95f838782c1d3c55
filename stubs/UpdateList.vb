' Stand-in for Windows' own record of updates, read and written by the WMI and Windows Update
' stand-ins: ~/.windows/updates.txt, one update a line, "KB id|state|title", where state is
' installed, available (offered by Windows Update, not installed) or hidden.
Friend Module UpdateList

    Private ReadOnly ListPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".windows", "updates.txt")

    Friend Function Read() As List(Of String())
        Return IO.File.ReadAllLines(ListPath).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split({"|"c}, 3)).ToList()
    End Function

    Friend Sub SetState(kb As String, state As String)
        Dim updates = Read()
        For Each u In updates
            If u(0) = kb Then u(1) = state
        Next
        IO.File.WriteAllLines(ListPath, updates.Select(Function(u) String.Join("|", u)))
    End Sub
End Module
