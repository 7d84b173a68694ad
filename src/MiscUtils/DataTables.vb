' Wraps a list in a payload object whose data field refers to that list.
Namespace MiscUtils
Public Class DataTable
    Public Shared Function MakeDataTableAJAXPayload(Of T)(Data As List(Of T)) As DataTablePayload(Of T)

        Return New DataTablePayload(Of T)() With {
            .data = Data
        }
    End Function
End Class
Public Class DataTablePayload(Of T)
    Public data As New List(Of T)
End Class
End Namespace
