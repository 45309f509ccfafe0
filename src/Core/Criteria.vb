Namespace Cylaza.Mediware.CAS.Core

    ' A WHERE clause: each value is SQL text that the caller has made ready, and it stays as given.
    Public Class Criteria
        Private ReadOnly lstItems As New List(Of String)

        Public Sub Add(ByVal sField As String, ByVal sOperator As String, ByVal sValue As String, ByVal sJoin As String)
            If lstItems.Count > 0 Then lstItems.Add(If(sJoin = "", "AND", sJoin))
            lstItems.Add(sField & " " & sOperator & " (" & sValue & ")")
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(" ", lstItems)
        End Function
    End Class
End Namespace
