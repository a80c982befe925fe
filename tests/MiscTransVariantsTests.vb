Imports System.Xml

' The voucher variants' jobs through their OM classes, each on its request file
' (MiscTrans_<variant>.xml) and menu (one approval), plus the slips mended in BRV and CPVSO.
<Collection("db")>
Public Class MiscTransVariantsTests
    Private Shared Function Req(ByVal strV As String, ByVal ParamArray arrSets() As String) As String
        Return Request("MiscTrans_" & strV, arrSets)
    End Function

    Private Shared Function RunV(ByVal strV As String, ByVal strFunction As String, ByVal strXml As String, ByVal ParamArray arrArgs() As String) As String()
        Return Run("OM_MiscTrans_" & strV, strFunction, strXml, arrArgs)
    End Function

    Private Shared Function SetToDB(ByVal strV As String, ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        Return RunV(strV, "FnSetToDB", Edit(strXml, arrSets), "False")
    End Function

    ' A new voucher of the request's two lines, queued for approval.
    Private Shared Function Create(ByVal strV As String, ByVal ParamArray arrSets() As String) As String
        Return SetToDB(strV, Req(strV, arrSets), "evOprtnTag=NC")(1)
    End Function

    Private Shared Function Approve(ByVal strV As String, ByVal strQueued As String) As String()
        Return SetToDB(strV, strQueued, "evOprtnTag=A", "evUsrId=U02")
    End Function




    Private Shared Function Count(ByVal strTable As String, ByVal strId As String) As Integer
        Return CInt(Query("SELECT count(*) FROM """ & strTable & """ WHERE ""FASTxnID"" = @p0", strId).Rows(0)(0))
    End Function

    <Theory>
    <InlineData("BPV", "101020", "CrAmt")>
    <InlineData("BPVRO", "501023", "CrAmt")>
    <InlineData("BPVSO", "101020", "CrAmt")>
    <InlineData("BRV", "101020", "DrAmt")>
    <InlineData("BRVRO", "501010", "DrAmt")>
    <InlineData("BRVSO", "101020", "DrAmt")>
    <InlineData("BRV_bulk", "101020", "DrAmt")>
    <InlineData("CPV", "101010", "CrAmt")>
    <InlineData("CPVSO", "101010", "CrAmt")>
    <InlineData("CRV", "101010", "DrAmt")>
    <InlineData("CRVSO", "101010", "DrAmt")>
    <InlineData("CRV_bulk", "101010", "DrAmt")>
    <InlineData("SO", "501010", "")>
    <InlineData("bulk", "501010", "")>
    Public Sub InitPageAndNewSetTheDefaultLine(ByVal strV As String, ByVal strGlHead As String, ByVal strCtlAmt As String)
        Dim arrInit() As String = RunV(strV, "FnInitPage", Req(strV, "INT_tMiscTxnHdr.TXTtrBrID="))
        Assert.Equal("101", Cell(arrInit(1), "INT_tMiscTxnDet/BrId"))
        Dim arrRes() As String = RunV(strV, "FnFetchFrmDB", arrInit(1))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("GL01", Cell(arrRes(1), "INT_tMiscTxnDet/PrdID"))
        Assert.Equal(strGlHead, Cell(arrRes(1), "INT_tMiscTxnDet/GlHeadID"))
        If strCtlAmt <> "" Then Assert.Equal("500", Cell(arrRes(1), "TBLCONTROL/" & strCtlAmt))
    End Sub

    ' Queued on NC; posted on approval with the variant's voucher type and its own ledger fields.
    <Theory>
    <InlineData("BPV", "BPV", "FAS", "TXTInFavour", "Acme Supplies|Acme Supplies")>
    <InlineData("BPVRO", "BPV", "FAS", "TXTtrBrID", "501023|501023")>
    <InlineData("BPVSO", "BPVSO", "FAS", "TXTCHQNo", "000123|000123")>
    <InlineData("BRV", "BRV", "FAS", "InstrTyp", "CHQ|")>
    <InlineData("BRVRO", "BRV", "FAS", "TxnDraweeBnk", "State Bank|")>
    <InlineData("BRVSO", "BRVSO", "FAS", "TXTMICRNO", "400002001|")>
    <InlineData("BRV_bulk", "BRV", "FAS", "TxnChqNo", "000456|")>
    <InlineData("CPV", "CPV", "FAS", "", "")>
    <InlineData("CPVSO", "CPVSO", "CPVSO", "", "")>
    <InlineData("CRV", "CRV", "FAS", "", "")>
    <InlineData("CRVSO", "CRVSO", "CRVSO", "", "")>
    <InlineData("CRV_bulk", "CRV", "FAS", "", "")>
    <InlineData("SO", "JVSO", "JVSO", "", "")>
    <InlineData("bulk", "JV", "FAS", "", "")>
    Public Sub CreateQueuesAndApprovalPosts(ByVal strV As String, ByVal strVchType As String, ByVal strInitFrom As String, ByVal strLdgrCol As String, ByVal strLdgrVals As String)
        Dim strQueued As String = Create(strV)
        Dim strId As String = Id(strQueued)
        Assert.Equal("P023", Codes(strQueued))
        Assert.Equal("N", CStr(Hdr(strId)("Approve")))
        Assert.Equal(0, Count("FAS_tDayTrans", strId))
        Dim arrRes() As String = Approve(strV, strQueued)
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P003", Codes(arrRes(1)))
        Assert.Equal("Y", CStr(Hdr(strId)("Approve")))
        Dim dtFAS As DataTable = Query("SELECT DISTINCT ""VchType"", ""InitFrom"" FROM ""FAS_tDayTrans"" WHERE ""FASTxnID"" = @p0", strId)
        Assert.Equal(strVchType & "/" & strInitFrom, CStr(dtFAS.Rows(0)(0)) & "/" & CStr(dtFAS.Rows(0)(1)))
        Assert.Equal(2, Count("FAS_tDayTrans", strId))
        Assert.Equal(If(Cell(Req(strV), "INT_tMiscTxnHdr").Contains("OffiNote"), "OffiNote-001.pdf", ""), CStr(Hdr(strId)("Attach")))
        If strLdgrCol <> "" Then
            Dim dtLdgr As DataTable = Query("SELECT COALESCE(""" & strLdgrCol & """, '') FROM ""INT_tInstLdgrDet"" WHERE ""FASTxnID"" = @p0 ORDER BY ""TxnType"" DESC", strId)
            Assert.Equal(strLdgrVals, String.Join("|", dtLdgr.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        End If
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")>
    <InlineData("BRVSO")> <InlineData("BRV_bulk")> <InlineData("CPV")> <InlineData("CPVSO")> <InlineData("CRV")>
    <InlineData("CRVSO")> <InlineData("CRV_bulk")> <InlineData("SO")> <InlineData("bulk")>
    Public Sub ViewAndPrintAnApprovedVoucher(ByVal strV As String)
        Dim strId As String = Id(Approve(strV, Create(strV))(1))
        Dim arrRes() As String = RunV(strV, "FnFetchFrmDB", Req(strV, "evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=" & strId))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(2, New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(arrRes(1), "TBLCONTROL/TranDet_GrdXml")).Tables(0).Rows.Count)
        If strV.Contains("bulk") Then Assert.Contains("CBOEMI=""Y""", Cell(arrRes(1), "TBLCONTROL/TranDet_GrdXml"))
        arrRes = SetToDB(strV, Req(strV, "INT_tMiscTxnHdr.FASTxnID=" & strId), "evOprtnTag=P")
        Assert.Equal("P010", Codes(arrRes(1)))
        Assert.Contains("FromNo=" & strId, Cell(arrRes(1), "TBLCONTROLDEF/URL"))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")>
    <InlineData("BRVSO")> <InlineData("BRV_bulk")> <InlineData("CPV")> <InlineData("CPVSO")> <InlineData("CRV")>
    <InlineData("CRVSO")> <InlineData("CRV_bulk")> <InlineData("SO")> <InlineData("bulk")>
    Public Sub ModifyThenRejectAQueuedVoucher(ByVal strV As String)
        Dim strQueued As String = Create(strV)
        Dim strId As String = Id(strQueued)
        Assert.Equal("-1", SetToDB(strV, strQueued, "evOprtnTag=MC", "evUsrId=U03")(0))
        Assert.Equal("U03", CStr(Hdr(strId)("LstModBy")))
        Dim arrRes() As String = SetToDB(strV, strQueued, "evOprtnTag=R", "evUsrId=U02")
        Assert.Equal("P004", Codes(arrRes(1)))
        Assert.Equal("Y", CStr(Hdr(strId)("Reject")))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")>
    <InlineData("BRVSO")> <InlineData("BRV_bulk")> <InlineData("CPV")> <InlineData("CPVSO")> <InlineData("CRV")>
    <InlineData("CRVSO")> <InlineData("CRV_bulk")> <InlineData("SO")> <InlineData("bulk")>
    Public Sub DeleteRemovesAQueuedVoucher(ByVal strV As String)
        Dim strQueued As String = Create(strV)
        Dim arrRes() As String = RunV(strV, "FnDeleteFrmDB", Edit(strQueued, "evOprtnTag=D"))
        Assert.Equal("P002", Codes(arrRes(1)))
        Assert.Equal(0, Count("INT_tMiscTxnHdr", Id(strQueued)))
        Assert.Equal(0, Count("INT_tInstLdgrHdr", Id(strQueued)))
    End Sub

    ' In BRV this also runs the mended FnFetchHDU, whose tag tests now read the field.
    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")>
    <InlineData("BRVSO")> <InlineData("BRV_bulk")> <InlineData("CPV")> <InlineData("CPVSO")> <InlineData("CRV")>
    <InlineData("CRVSO")> <InlineData("CRV_bulk")> <InlineData("SO")> <InlineData("bulk")>
    Public Sub DraftIsSavedAndLoaded(ByVal strV As String)
        Dim strMnu As String = Cell(Req(strV), "evMnuId")
        Assert.Equal("P005", Codes(SetToDB(strV, Req(strV), "evOprtnTag=NF")(1)))
        Dim strKey As String = Query("SELECT max(""HDU_PK_ID""::integer)::text FROM ""FRW_tDraft"" WHERE ""MnuID"" = @p0", strMnu).Rows(0)(0)
        Dim arrRes() As String = RunV(strV, "FnFetchFrmDB", Req(strV, "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("", Codes(arrRes(1)))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")>
    <InlineData("BRVSO")> <InlineData("BRV_bulk")> <InlineData("CPV")> <InlineData("CPVSO")> <InlineData("CRV")>
    <InlineData("CRV_bulk")> <InlineData("SO")> <InlineData("bulk")>
    Public Sub ConfirmInfoGivesTheVouchersReference(ByVal strV As String)
        Dim strSaved As String = Create(strV)
        Dim arrRes() As String = RunV(strV, "FnLSASMSG", Edit(strSaved, "evOprtnTag=MC"), "False")
        Assert.Matches("^\d+,\d+$", arrRes(0))
        Assert.Equal(Id(strSaved), arrRes(1))
    End Sub

    <Fact>
    Public Sub CPVHistoryLoadsTheEntryAfterItsApproval()
        Dim strQueued As String = Create("CPV")
        Dim strId As String = Id(strQueued)
        Dim strKey As String = Query("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = 'MTCPV' AND ""ScrMVal"" = @p0", "0|" & strId & "|15-Dec-2026").Rows(0)(0)
        Assert.Equal("P003", Codes(Approve("CPV", strQueued)(1)))
        Dim arrRes() As String = RunV("CPV", "FnFetchFrmDB", Req("CPV", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, Id(arrRes(1)))
    End Sub

    <Fact>
    Public Sub BRVLoadsItsPendingEntry()
        Dim strId As String = Id(Create("BRV"))
        Dim strKey As String = Query("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = 'MTBRV' AND ""ScrMVal"" = @p0", "0|" & strId & "|15-Dec-2026").Rows(0)(0)
        Dim arrRes() As String = RunV("BRV", "FnFetchFrmDB", Req("BRV", "evOprtnTag=U", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, Id(arrRes(1)))
    End Sub

    <Fact>
    Public Sub CPVSOPostsEachOfTwoLines()
        Dim strId As String = Id(Create("CPVSO"))
        Assert.Equal(2, Count("INT_tInstLdgrHdr", strId))
        Assert.Equal("C,D", String.Join(",", Query("SELECT ""TxnType"" FROM ""INT_tInstLdgrDet"" WHERE ""FASTxnID"" = @p0 ORDER BY 1", strId).Rows.Cast(Of DataRow).Select(Function(r) r(0))))
    End Sub

    ' With the header's pre-advance flag the approval reports the EMI lines (P042); a voucher
    ' without EMI lines fails the check and stays pending.
    <Theory>
    <InlineData("BRV_bulk")> <InlineData("CRV_bulk")> <InlineData("bulk")>
    Public Sub BulkApprovalRunsThePreAdvanceCheck(ByVal strV As String)
        Dim strQueued As String = Create(strV, "INT_tMiscTxnHdr.preadvpay=Y")
        Dim arrRes() As String = Approve(strV, strQueued)
        Assert.Equal("P003,P042", Codes(arrRes(1)))
        Assert.Contains("Pre-advance payment of 500 on 1 EMI line(s) of voucher " & Id(strQueued), arrRes(1))
        strQueued = SetToDB(strV, Req(strV, "INT_tMiscTxnHdr.preadvpay=Y", "TBLCONTROL.TranDet_GrdXml=" & Cell(Req(strV), "TBLCONTROL/TranDet_GrdXml").Replace("CBOEMI=""Y""", "CBOEMI=""N""")), "evOprtnTag=NC")(1)
        arrRes = Approve(strV, strQueued)
        Assert.Equal("0", arrRes(0))
        Assert.Equal("E001", Codes(arrRes(1)))
        Assert.Equal("N", CStr(Hdr(Id(strQueued))("Approve")))
        Assert.Equal(0, Count("FAS_tDayTrans", Id(strQueued)))
    End Sub
End Class
