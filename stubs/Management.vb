' Stand-in for WMI (System.Management), which Mono leaves unimplemented: answers a WQL query
' "SELECT properties FROM Win32_QuickFixEngineering" with one object per installed update of
' the update list (UpdateList), its HotFixID the KB id. Only the members that Form1 calls.
Namespace Global.System.Management

    Public Class WqlObjectQuery
        Public ReadOnly Property QueryString As String

        Public Sub New(query As String)
            QueryString = query
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As WqlObjectQuery

        Public Sub New(query As WqlObjectQuery)
            Me.query = query
        End Sub

        Public Function [Get]() As List(Of ManagementBaseObject)
            If Not Text.RegularExpressions.Regex.IsMatch(query.QueryString, "^SELECT\s+.+\s+FROM\s+Win32_QuickFixEngineering$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then Throw New NotSupportedException("WQL: " & query.QueryString)
            Return Global.NaprawPDFInsertGT.UpdateList.Read().Where(Function(u) u(1) = "installed").Select(Function(u) New ManagementBaseObject(u(0))).ToList()
        End Function
    End Class

    Public Class ManagementBaseObject
        Private ReadOnly hotFixID As String

        Friend Sub New(hotFixID As String)
            Me.hotFixID = hotFixID
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                If Not propertyName.Equals("HotFixID", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Not found: " & propertyName)
                Return hotFixID
            End Get
        End Property
    End Class
End Namespace
