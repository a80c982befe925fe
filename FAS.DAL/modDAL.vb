Imports WELNONOFRW.FRW.TTDeveloper

' What the DAL classes share.
Friend Module modDAL
    ' "-1" with the rows as DataSet XML, "0" when there are none.
    Friend Function FnRtnRows(ByVal dsRes As DataSet) As String()
        If dsRes.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
        Return New String() {"-1", New StrManip().FnDSToXML(dsRes), ""}
    End Function

    ' The audit columns a screen may add to a record's row.
    Friend ReadOnly arrAudit() As String = {"CrtdBy", "CrtdDt", "LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit"}

    ' The columns of arrCols that the row carries (a reject, tag R, marks the row rejected): their
    ' values go into lstVals, and for each one strCols gets ", ""Col""", strPrms ", @pN" and
    ' strSets ", ""Col"" = @pN", N being its value's place in lstVals.
    Friend Sub FnColList(ByVal ColnEntVar() As Collection, ByVal drRow As DataRow, ByVal arrCols() As String, ByVal lstVals As List(Of Object), ByRef strCols As String, ByRef strPrms As String, ByRef strSets As String)
        If New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "R" Then
            drRow.Table.Columns.Add("Reject")
            drRow("Reject") = "Y"
        End If
        For Each strCol As String In arrCols
            If drRow.Table.Columns.Contains(strCol) Then
                lstVals.Add(Convert.ToString(drRow(strCol)))
                strCols &= ", """ & strCol & """"
                strPrms &= ", @p" & (lstVals.Count - 1)
                strSets &= ", """ & strCol & """ = @p" & (lstVals.Count - 1)
            End If
        Next
    End Sub

    ' The screen's connection key (evUsrId & evMnuId & evDateTime), rebuilt from the entity
    ' variables of the XML a member received, so it writes inside the screen's transaction.
    Friend Function FnUnqID(ByVal ColnEntVar() As Collection) As String
        Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Return objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
    End Function
End Module
