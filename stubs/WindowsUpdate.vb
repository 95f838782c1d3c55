' Stand-in for the Windows Update Agent's COM object "Microsoft.Update.Session": searches the
' update list (UpdateList) and hides updates in it. Only the members that Form1 calls late-bound.
<Runtime.InteropServices.ProgId("Microsoft.Update.Session")>
Public Class UpdateSession

    Public Function CreateUpdateSearcher() As UpdateSearcher
        Return New UpdateSearcher()
    End Function
End Class

Public Class UpdateSearcher

    ' Criteria are clauses joined by "and": IsInstalled=0/1, IsHidden=0/1, Type='Software'.
    Public Function Search(criteria As String) As SearchResult
        Dim found = UpdateList.Read()
        For Each clause In criteria.Split({" and "}, StringSplitOptions.None)
            Dim kv = clause.Trim().Split("="c)
            Dim state As String = Nothing
            Select Case kv(0)
                Case "IsInstalled" : state = "installed"
                Case "IsHidden" : state = "hidden"
                Case "Type" : If kv(1) = "'Software'" Then Continue For
            End Select
            If state Is Nothing OrElse (kv(1) <> "0" AndAlso kv(1) <> "1") Then Throw New ArgumentException("Search criteria: " & clause)
            found = found.Where(Function(u) (u(1) = state) = (kv(1) = "1")).ToList()
        Next
        Return New SearchResult With {.Updates = found.Select(Function(u) New Update(u(0), u(2))).ToList()}
    End Function
End Class

Public Class SearchResult
    Public Property Updates As List(Of Update)
End Class

Public Class Update
    Private ReadOnly kb As String

    Public ReadOnly Property Title As String

    Friend Sub New(kb As String, title As String)
        Me.kb = kb
        Me.Title = title
    End Sub

    Public WriteOnly Property IsHidden As Boolean
        Set(value As Boolean)
            UpdateList.SetState(kb, If(value, "hidden", "available"))
        End Set
    End Property
End Class
