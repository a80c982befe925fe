Namespace WELNONOGEN
    ' Entity variables of a screen: one Collection per variable, holding its name, then its value.
    Public Class clsWELNONOGEN
        ' Value of the variable of that exact name, else of the first that matches ignoring case;
        ' "" when there is none.
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            Try
                Dim colVar As Collection = FnFindEntVar(ColnEntVar, strName)
                If colVar Is Nothing Then Return ""
                Return Convert.ToString(colVar(2))
            Catch
                Throw
            End Try
        End Function

        ' Sets the variable's value, adding the variable when it is missing.
        Public Sub FnChngEntColValues(ByRef ColnEntVar() As Collection, ByVal strName As String, ByVal objValue As Object)
            Try
                Dim colVar As Collection = FnFindEntVar(ColnEntVar, strName)
                If colVar Is Nothing Then
                    colVar = New Collection
                    colVar.Add(strName)
                    Dim intLen As Integer = If(ColnEntVar Is Nothing, 0, ColnEntVar.Length)
                    ReDim Preserve ColnEntVar(intLen)
                    ColnEntVar(intLen) = colVar
                Else
                    colVar.Remove(2)
                End If
                colVar.Add(Convert.ToString(objValue))
            Catch
                Throw
            End Try
        End Sub

        Private Function FnFindEntVar(ByVal ColnEntVar() As Collection, ByVal strName As String) As Collection
            If ColnEntVar Is Nothing Then Return Nothing
            For Each colVar As Collection In ColnEntVar
                If colVar(1) = strName Then Return colVar
            Next
            For Each colVar As Collection In ColnEntVar
                If String.Equals(colVar(1), strName, StringComparison.OrdinalIgnoreCase) Then Return colVar
            Next
            Return Nothing
        End Function
    End Class
End Namespace
