' Rules of the office note and the print check that the voucher jobs' tests leave out, through
' OM_MiscTrans (MISCTRN needs one approval, MISCTRN0 none).
<Collection("db")>
Public Class LedgerPostingTests
    Private Shared Function FnSave(ByVal ParamArray arrSets() As String) As String()
        Return FnRun("OM_MiscTrans", "FnSetToDB", FnRequest("MiscTrans", arrSets), "False")
    End Function

    <Fact>
    Public Sub NewVoucherStoresItsOfficeNote()
        Dim strId As String = FnId(FnSave("evOprtnTag=NC", "evMnuId=MISCTRN0", "INT_tMiscTxnHdr.Attach=note.pdf")(1))
        Assert.Equal("note.pdf", CStr(FnHdr(strId)("Attach")))
    End Sub

    <Fact>
    Public Sub PrintRefusesAPendingOrMissingVoucher()
        Dim strId As String = FnId(FnSave("evOprtnTag=NC")(1))
        Dim arrRes() As String = FnSave("evOprtnTag=P", "INT_tMiscTxnHdr.FASTxnID=" & strId)
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V038", FnCodes(arrRes(1)))
        Assert.Equal("V017", FnCodes(FnSave("evOprtnTag=P", "INT_tMiscTxnHdr.FASTxnID=999")(1)))
    End Sub
End Class
