Imports TTDataAccess.FRW.TTDataAccess

' Office-note attachments of the voucher screens, shared by the Partial OM classes whose other
' half stores them (OM_MiscTrans, OM_MiscTransTDS, and the variants BPVRO, BRVRO, SO, bulk).
Friend Module modOffiNote
    ' Stores the header's Attach on its voucher (FASTxnID and OprBrID of the MiscTxnHdr row),
    ' inside the transaction open under strUnqID.
    Friend Sub FnSaveOffiNoteAttch(ByVal strUnqID As String, ByVal strHdrXml As String)
        Try
            Dim drHdr As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strHdrXml).Tables(0).Rows(0)
            DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""INT_tMiscTxnHdr"" SET ""Attach"" = @p0 WHERE ""FASTxnID"" = @p1 AND ""OprBrID"" = @p2", drHdr("Attach"), drHdr("FASTxnID"), drHdr("OprBrID"))
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Module
