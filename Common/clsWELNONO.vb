Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config

Namespace DAL_WELNONO
    ' The common data-access module: list items and record status.
    Public Class clsWELNONO
        Private objTxn As New DAComCon
        Private objBConfg As New CBS_Config

        Public Sub FuncInitComp()
        End Sub

        ' The list rows (Code, Description) of one purpose, on a connection of its own.
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal colParam1 As Collection, ByVal colParam2 As Collection) As DataSet
            Dim strLstID As String = strUnqID & "|LIST"
            Try
                objTxn.FuncCreateConnection(strLstID, objBConfg.GetCnStr)
                Return DAComCon.FuncExecuteDataSet(strLstID, "SELECT ""Code"", ""Description"" FROM ""GEN_tListItem"" WHERE ""Purpose"" = @p0 ORDER BY ""SlNo""", strPurpose)
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strLstID)
            End Try
        End Function
    End Class
End Namespace
