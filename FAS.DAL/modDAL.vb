Imports WELNONOFRW.FRW.TTDeveloper

' What the DAL classes share.
Friend Module modDAL
    ' "-1" with the rows as DataSet XML, "0" when there are none.
    Friend Function FnRtnRows(ByVal dsRes As DataSet) As String()
        If dsRes.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
        Return New String() {"-1", New StrManip().FnDSToXML(dsRes), ""}
    End Function

    ' The screen's connection key (evUsrId & evMnuId & evDateTime), rebuilt from the entity
    ' variables of the XML a member received, so it writes inside the screen's transaction.
    Friend Function FnUnqID(ByVal ColnEntVar() As Collection) As String
        Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Return objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
    End Function
End Module
