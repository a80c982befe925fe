' The voucher variants' jobs through their OM classes, each on its request file
' (MiscTrans_<variant>.xml) and menu (one approval), plus CPV's history view, BRV's pending load
' and the bulk forms' pre-advance check.
<Collection("db")>
Public Class MiscTransVariantsTests
    Private Shared Function FnReq(ByVal strV As String, ByVal ParamArray arrSets() As String) As String
        Return FnRequest("MiscTrans_" & strV, arrSets)
    End Function

    ''' <summary>
    ''' Prefixes the variant code to get the OM class, so "CRV_bulk" calls OM_MiscTrans_CRV_bulk.
    ''' </summary>
    Private Shared Function FnRunV(ByVal strV As String, ByVal strFunction As String, ByVal strXml As String, ByVal ParamArray arrArgs() As String) As String()
        Return FnRun("OM_MiscTrans_" & strV, strFunction, strXml, arrArgs)
    End Function

    ''' <summary>
    ''' Applies the settings to the given XML, then runs the variant's FnSetToDB with the trailing
    ''' "False".
    ''' </summary>
    Private Shared Function FnSetToDB(ByVal strV As String, ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        Return FnRunV(strV, "FnSetToDB", FnEdit(strXml, arrSets), "False")
    End Function

    ' A new voucher of the request's two lines, queued for approval.
    Private Shared Function FnCreate(ByVal strV As String, ByVal ParamArray arrSets() As String) As String
        ' Returns only element 1, the saved screen, from which callers take the id and the codes.
        Return FnSetToDB(strV, FnReq(strV, arrSets), "evOprtnTag=NC")(1)
    End Function

    ''' <summary>
    ''' Approves as U02, with the rest of the screen as the save returned it.
    ''' </summary>
    Private Shared Function FnApprove(ByVal strV As String, ByVal strQueued As String) As String()
        Return FnSetToDB(strV, strQueued, "evOprtnTag=A", "evUsrId=U02")
    End Function

    ''' <summary>
    ''' Fourteen variant codes, each wrapped in a one-element array as xUnit MemberData expects.
    ''' Each theory below runs once per code.
    ''' </summary>
    Public Shared ReadOnly Property Variants As IEnumerable(Of Object()) = {"BPV", "BPVRO", "BPVSO", "BRV", "BRVRO", "BRVSO", "BRV_bulk", "CPV", "CPVSO", "CRV", "CRVSO", "CRV_bulk", "SO", "bulk"}.Select(Function(s) New Object() {s})

    ' CRVSO has no FnLSASMSG.
    Public Shared ReadOnly Property VariantsWithLSASMSG As IEnumerable(Of Object()) = Variants.Where(Function(r) r(0) <> "CRVSO")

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
        ' TXTtrBrID is blanked before FnInitPage. The init result is then fed to FnFetchFrmDB, so
        ' the default line is built on the seeded screen.
        Dim arrInit() As String = FnRunV(strV, "FnInitPage", FnReq(strV, "INT_tMiscTxnHdr.TXTtrBrID="))
        Assert.Equal("101", FnCell(arrInit(1), "INT_tMiscTxnDet/BrId"))
        Dim arrRes() As String = FnRunV(strV, "FnFetchFrmDB", arrInit(1))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("GL01", FnCell(arrRes(1), "INT_tMiscTxnDet/PrdID"))
        Assert.Equal(strGlHead, FnCell(arrRes(1), "INT_tMiscTxnDet/GlHeadID"))
        ' The control amount sits in CrAmt or DrAmt depending on the variant and must be 500. An
        ' empty column name, as for SO and bulk, skips this check.
        If strCtlAmt <> "" Then Assert.Equal("500", FnCell(arrRes(1), "TBLCONTROL/" & strCtlAmt))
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
        Dim strQueued As String = FnCreate(strV)
        Dim strId As String = FnId(strQueued)
        Assert.Equal("P023", FnCodes(strQueued))
        Assert.Equal("N", CStr(FnHdr(strId)("Approve")))
        Assert.Equal(0, FnCount("FAS_tDayTrans", "FASTxnID", strId))
        Dim arrRes() As String = FnApprove(strV, strQueued)
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P003", FnCodes(arrRes(1)))
        Assert.Equal("Y", CStr(FnHdr(strId)("Approve")))
        ' All day-transaction rows must share one VchType/InitFrom pair. For example, BPVRO posts
        ' as BPV/FAS, BPVSO as BPVSO/FAS, CPVSO as CPVSO/CPVSO and SO as JVSO/JVSO.
        Dim dtFAS As DataTable = FnQuery("SELECT DISTINCT ""VchType"", ""InitFrom"" FROM ""FAS_tDayTrans"" WHERE ""FASTxnID"" = @p0", strId)
        Assert.Equal(strVchType & "/" & strInitFrom, CStr(dtFAS.Rows(0)(0)) & "/" & CStr(dtFAS.Rows(0)(1)))
        Assert.Equal(2, FnCount("FAS_tDayTrans", "FASTxnID", strId))
        ' Expects the attachment OffiNote-001.pdf only when the variant's request header holds an
        ' OffiNote element, and an empty Attach otherwise.
        Assert.Equal(If(FnCell(FnReq(strV), "INT_tMiscTxnHdr").Contains("OffiNote"), "OffiNote-001.pdf", ""), CStr(FnHdr(strId)("Attach")))
        If strLdgrCol <> "" Then
            ' Rows are ordered by TxnType descending, and nulls become '' through COALESCE. The
            ' expected text joins both lines with '|', so "CHQ|" means the second line's value is
            ' blank.
            Dim dtLdgr As DataTable = FnQuery("SELECT COALESCE(""" & strLdgrCol & """, '') FROM ""INT_tInstLdgrDet"" WHERE ""FASTxnID"" = @p0 ORDER BY ""TxnType"" DESC", strId)
            Assert.Equal(strLdgrVals, String.Join("|", dtLdgr.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        End If
    End Sub

    <Theory>
    <MemberData(NameOf(Variants))>
    Public Sub ViewAndPrintAnApprovedVoucher(ByVal strV As String)
        ' Creates and approves the voucher, then takes the id from the approval's returned screen.
        Dim strId As String = FnId(FnApprove(strV, FnCreate(strV))(1))
        Dim arrRes() As String = FnRunV(strV, "FnFetchFrmDB", FnReq(strV, "evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=" & strId))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(2, New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(FnCell(arrRes(1), "TBLCONTROL/TranDet_GrdXml")).Tables(0).Rows.Count)
        ' In bulk variants, the viewed lines also carry CBOEMI="Y".
        If strV.Contains("bulk") Then Assert.Contains("CBOEMI=""Y""", FnCell(arrRes(1), "TBLCONTROL/TranDet_GrdXml"))
        arrRes = FnSetToDB(strV, FnReq(strV, "INT_tMiscTxnHdr.FASTxnID=" & strId), "evOprtnTag=P")
        Assert.Equal("P010", FnCodes(arrRes(1)))
        Assert.Equal("Receipt Number " & strId, FnCell(arrRes(1), "Messages/Msg"))
        Assert.Contains("FromNo=" & strId, FnCell(arrRes(1), "TBLCONTROLDEF/URL"))
    End Sub

    <Theory>
    <MemberData(NameOf(Variants))>
    Public Sub ModifyThenRejectAQueuedVoucher(ByVal strV As String)
        Dim strQueued As String = FnCreate(strV)
        Dim strId As String = FnId(strQueued)
        ' MC by U03 on the queued screen is recorded in LstModBy before U02 rejects it.
        Assert.Equal("-1", FnSetToDB(strV, strQueued, "evOprtnTag=MC", "evUsrId=U03")(0))
        Assert.Equal("U03", CStr(FnHdr(strId)("LstModBy")))
        Dim arrRes() As String = FnSetToDB(strV, strQueued, "evOprtnTag=R", "evUsrId=U02")
        Assert.Equal("P004", FnCodes(arrRes(1)))
        Assert.Equal("Y", CStr(FnHdr(strId)("Reject")))
    End Sub

    <Theory>
    <MemberData(NameOf(Variants))>
    Public Sub DeleteRemovesAQueuedVoucher(ByVal strV As String)
        Dim strQueued As String = FnCreate(strV)
        ' In every variant, deleting a queued voucher removes its header and ledger headers.
        Dim arrRes() As String = FnRunV(strV, "FnDeleteFrmDB", FnEdit(strQueued, "evOprtnTag=D"))
        Assert.Equal("P002", FnCodes(arrRes(1)))
        Assert.Equal(0, FnCount("INT_tMiscTxnHdr", "FASTxnID", FnId(strQueued)))
        Assert.Equal(0, FnCount("INT_tInstLdgrHdr", "FASTxnID", FnId(strQueued)))
    End Sub

    <Theory>
    <MemberData(NameOf(Variants))>
    Public Sub DraftIsSavedAndLoaded(ByVal strV As String)
        ' The menu comes from the variant's own request file, because drafts are looked up by
        ' menu.
        Dim strMnu As String = FnCell(FnReq(strV), "evMnuId")
        Assert.Equal("P005", FnCodes(FnSetToDB(strV, FnReq(strV), "evOprtnTag=NF")(1)))
        Dim strKey As String = FnQuery("SELECT max(""HDU_PK_ID""::integer)::text FROM ""FRW_tDraft"" WHERE ""MnuID"" = @p0", strMnu).Rows(0)(0)
        Dim arrRes() As String = FnRunV(strV, "FnFetchFrmDB", FnReq(strV, "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        ' Loading a draft returns no message codes at all.
        Assert.Equal("", FnCodes(arrRes(1)))
    End Sub

    <Theory>
    <MemberData(NameOf(VariantsWithLSASMSG))>
    Public Sub ConfirmInfoGivesTheVouchersReference(ByVal strV As String)
        Dim strSaved As String = FnCreate(strV)
        Dim arrRes() As String = FnRunV(strV, "FnLSASMSG", FnEdit(strSaved, "evOprtnTag=MC"), "False")
        Assert.Matches("^\d+,\d+$", arrRes(0))
        Assert.Equal(FnId(strSaved), arrRes(1))
    End Sub

    <Fact>
    Public Sub CPVHistoryLoadsTheEntryAfterItsApproval()
        Dim strQueued As String = FnCreate("CPV")
        Dim strId As String = FnId(strQueued)
        ' CPV's pending key is read under menu MTCPV before approval. After approval, the H fetch
        ' still loads the voucher by that key.
        Dim strKey As String = FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = 'MTCPV' AND ""ScrMVal"" = @p0", "0|" & strId & "|15-Dec-2026").Rows(0)(0)
        Assert.Equal("P003", FnCodes(FnApprove("CPV", strQueued)(1)))
        Dim arrRes() As String = FnRunV("CPV", "FnFetchFrmDB", FnReq("CPV", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, FnId(arrRes(1)))
    End Sub

    <Fact>
    Public Sub BRVLoadsItsPendingEntry()
        Dim strId As String = FnId(FnCreate("BRV"))
        ' BRV's pending entries are kept under menu MTBRV, and the U fetch by that key returns the
        ' same voucher.
        Dim strKey As String = FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = 'MTBRV' AND ""ScrMVal"" = @p0", "0|" & strId & "|15-Dec-2026").Rows(0)(0)
        Dim arrRes() As String = FnRunV("BRV", "FnFetchFrmDB", FnReq("BRV", "evOprtnTag=U", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, FnId(arrRes(1)))
    End Sub

    ' With the header's pre-advance flag the approval reports the EMI lines (P042); a voucher
    ' without EMI lines fails the check and stays pending.
    <Theory>
    <InlineData("BRV_bulk")> <InlineData("CRV_bulk")> <InlineData("bulk")>
    Public Sub BulkApprovalRunsThePreAdvanceCheck(ByVal strV As String)
        ' The first voucher keeps the request's EMI line (CBOEMI Y). Approval therefore adds P042
        ' and reports 500 on one EMI line.
        Dim strQueued As String = FnCreate(strV, "INT_tMiscTxnHdr.preadvpay=Y")
        Dim arrRes() As String = FnApprove(strV, strQueued)
        Assert.Equal("P003,P042", FnCodes(arrRes(1)))
        Assert.Contains("Pre-advance payment of 500 on 1 EMI line(s) of voucher " & FnId(strQueued), arrRes(1))
        ' The second voucher turns every CBOEMI Y into N, so no EMI line remains. Approval returns
        ' '0' with E001, the header stays unapproved and nothing is posted.
        strQueued = FnSetToDB(strV, FnReq(strV, "INT_tMiscTxnHdr.preadvpay=Y", "TBLCONTROL.TranDet_GrdXml=" & FnCell(FnReq(strV), "TBLCONTROL/TranDet_GrdXml").Replace("CBOEMI=""Y""", "CBOEMI=""N""")), "evOprtnTag=NC")(1)
        arrRes = FnApprove(strV, strQueued)
        Assert.Equal("0", arrRes(0))
        Assert.Equal("E001", FnCodes(arrRes(1)))
        Assert.Equal("N", CStr(FnHdr(FnId(strQueued))("Approve")))
        Assert.Equal(0, FnCount("FAS_tDayTrans", "FASTxnID", FnId(strQueued)))
    End Sub
End Class
