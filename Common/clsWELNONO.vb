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

        ' Sets the record-status variables from the record's pending entry: evRecModifiedStatus
        ' "Y" with who changed it last and when, or "N" and blanks when nothing is pending.
        Public Sub FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByRef ColnEntVar() As Collection, ByVal strOprtn As String, ByVal strOprBrID As String, ByVal strFlag1 As String, ByVal strFlag2 As String)
            Try
                Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
                Dim dsEnt As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT CASE WHEN ""LstModBy"" = '' THEN ""CrtdBy"" ELSE ""LstModBy"" END AS ""ModBy"", CASE WHEN ""LstModBy"" = '' THEN ""CrtdDt"" ELSE ""LstModDt"" " & _
                "END AS ""ModDt"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1 AND ""OprBrID"" = @p2", strMnuID, strScrMVal, strOprBrID)
                Dim blnPend As Boolean = dsEnt.Tables(0).Rows.Count > 0
                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", If(blnPend, "Y", "N"))
                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", If(blnPend, dsEnt.Tables(0).Rows(0)("ModBy"), ""))
                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", If(blnPend, dsEnt.Tables(0).Rows(0)("ModDt"), ""))
            Catch
                Throw
            End Try
        End Sub
    End Class
End Namespace
