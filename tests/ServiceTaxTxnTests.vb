' Drives the three service-tax screens through their OM classes and checks the returned status,
' message codes and XML, then the rows stored in the database. Each voucher test creates its own
' voucher with FnCreate, reads its number back with FnId and passes that XML or number to the next
' job, so the steps within a test depend on their order. FnLines reduces the encoded line grid to
' one string, so a whole posting compares in one assertion.
Imports System.Text.RegularExpressions

' Service-tax vouchers (OM_ServiceTaxTxn, _CPV, _SO): each job through the OM class on each
' screen, every test on vouchers it creates itself; parties ACC001-ACC003 of db/seed.sql.
<Collection("db")>
Public Class ServiceTaxTxnTests
    ''' <summary>
    ''' The class is "OM_" plus the screen name, and the Object result is taken as a string array:
    ''' element 0 is the status ("-1" on success, "0" when refused) and element 1 is the screen XML.
    ''' </summary>
    Private Function FnRun(ByVal strScreen As String, ByVal strFunction As String, ByVal strXml As String, ByVal ParamArray arrArgs() As String) As String()
        Return Screen.FnRun("OM_" & strScreen, strFunction, strXml, arrArgs)
    End Function

    ' A new voucher (NC) of the request's 5 lines with that narration; the screen XML it returns.
    Private Function FnCreate(ByVal strScreen As String, ByVal strNarration As String) As String
        Return FnRun(strScreen, "FnSetToDB", FnRequest(strScreen, "evOprtnTag=NC", "INT_tMiscTxnHdr.Narration1=" & strNarration), "False")(1)
    End Function

    ' The same voucher approved (A by a second user); the screen XML A returns.
    Private Function FnApprove(ByVal strScreen As String, ByVal strXml As String) As String
        ' Editing the XML that the create returned keeps its voucher number, so no lookup is
        ' needed before approving.
        Return FnRun(strScreen, "FnSetToDB", FnEdit(strXml, "evOprtnTag=A", "evUsrId=U02"), "False")(1)
    End Function

    ''' <summary>
    ''' Each inner array is one theory's argument list, here just the screen name; the property is
    ''' Shared because xUnit reads MemberData from static members.
    ''' </summary>
    Public Shared ReadOnly Property Screens As String()() = {New String() {"ServiceTaxTxn"}, New String() {"ServiceTaxTxnCPV"}, New String() {"ServiceTaxTxn_SO"}}

    ' The grid's lines as "D<head>:<amount>" / "C<head>:<amount>", comma separated.
    Private Function FnLines(ByVal strXml As String) As String
        ' The grid is carried HTML-encoded as text, so it is decoded before matching; with no
        ' TranDet_GrdXml element the result is an empty string.
        Dim strGrd As String = Net.WebUtility.HtmlDecode(Regex.Match(strXml, "<TranDet_GrdXml>(.*?)</TranDet_GrdXml>").Groups(1).Value)
        ' Relies on the attribute order GLHeadID, TxnType, DrAmt, CrAmt and on whole-number
        ' amounts; keeps only TxnType's first letter and adds the two amounts. Example: GLHeadID
        ' 501010, a TxnType starting with D, DrAmt 980 and CrAmt 0 give "D501010:980".
        Return String.Join(",", Regex.Matches(strGrd, "GLHeadID=""(\d+)"" TxnType=""(\w)\w+"" DrAmt=""(\d+)"" CrAmt=""(\d+)""").Select(Function(m) m.Groups(2).Value & m.Groups(1).Value & ":" & (CLng(m.Groups(3).Value) + CLng(m.Groups(4).Value))))
    End Function

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub InitPageFillsTheDefaults(ByVal strScreen As String)
        ' PrdID1 and BrID1 are blanked, so the 101 and 1000 checked below can only come from
        ' FnInitPage.
        Dim arrRes() As String = FnRun(strScreen, "FnInitPage", FnRequest(strScreen, "INT_tMiscTxnHdr.PrdID1=", "INT_tMiscTxnHdr.BrID1="))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<BrID1>101</BrID1><PrdID1>1000</PrdID1>", arrRes(1))
    End Sub

    ' N: the party's tax figures and the lines they give. ACC001: ST 15% and TDS 2%; ACC002: TDS
    ' only (SO through FnGetGLHead_BVP); ACC003: ST 12% on 40%, a zero TDS pair below its limit.
    <Theory>
    <InlineData("ServiceTaxTxn", "ACC001", "1000", "150", "20", "D501010:980,D101030:150,C101020:1130,D501010:20,C501030:20")>
    <InlineData("ServiceTaxTxn", "ACC002", "10000", "0", "200", "D501010:9800,C101020:9800,D501010:200,C501030:200")>
    <InlineData("ServiceTaxTxn_SO", "ACC002", "10000", "0", "200", "D501010:9800,C101020:9800,D501010:200,C501030:200")>
    <InlineData("ServiceTaxTxnCPV", "ACC003", "10000", "480", "0", "D501010:10000,D101030:480,C101010:10480,D501010:0,C501030:0")>
    Public Sub NewWorksOutTaxAndLines(ByVal strScreen As String, ByVal strAcct As String, ByVal strCash As String, ByVal strST As String, ByVal strTDS As String, ByVal strLines As String)
        ' The grid is blanked so that FnFetchFrmDB works the lines out. ACC001 on 1000: expense
        ' 1000 - 20 = 980, credit 980 + 150 = 1130. ACC002 on 10000: 10000 - 200 = 9800 on both
        ' sides. ACC003 on 10000: 10000 × 40% × 12% = 480, credit 10000 + 480 = 10480.
        Dim arrRes() As String = FnRun(strScreen, "FnFetchFrmDB", FnRequest(strScreen, "INT_tMiscTxnHdr.AcctID1=" & strAcct, "INT_tMiscTxnHdr.cashAmt=" & strCash, "TBLCONTROL.TranDet_GrdXml="))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<STAmt>" & strST & "</STAmt>", arrRes(1))
        Assert.Contains("<TDSAmt>" & strTDS & "</TDSAmt>", arrRes(1))
        Assert.Equal(strLines, FnLines(arrRes(1)))
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub CreateStoresThePendingVoucher(ByVal strScreen As String)
        Dim strXml As String = FnCreate(strScreen, "Created")
        Assert.Equal("P023", FnCodes(strXml))
        Dim drHdr As DataRow = FnHdr(FnId(strXml))
        ' 150 and 20 are the ACC001 figures on 1000 from NewWorksOutTaxAndLines, so the request
        ' file's own party and amount produce that case.
        Assert.Equal("N|150|20|AAACV1234F", String.Join("|", drHdr("Approve"), drHdr("STAmt"), drHdr("TDSAmt"), drHdr("TDSPanNo")))
        Assert.Equal(5, FnCount("INT_tMiscTxnDet", "FASTxnID", FnId(strXml)))
    End Sub

    <Fact>
    Public Sub CreateWithoutGSTIsRefused()
        ' A refused create has no voucher number, so the unique narration "No GST" is what proves
        ' that no header row was written.
        Dim arrRes() As String = FnRun("ServiceTaxTxn", "FnSetToDB", FnRequest("ServiceTaxTxn", "evOprtnTag=NC", "INT_tMiscTxnHdr.Narration1=No GST", "INT_tMiscTxnHdr.GST="), "False")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002", FnCodes(arrRes(1)))
        Assert.Equal(0, FnCount("INT_tMiscTxnHdr", "Narration1", "No GST"))
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub ViewShowsTheStoredLines(ByVal strScreen As String)
        Dim strID As String = FnId(FnCreate(strScreen, "Viewed"))
        ' With the grid blanked, the five lines must come from the stored voucher; an empty
        ' FnLines would still split into one item.
        Dim arrRes() As String = FnRun(strScreen, "FnFetchFrmDB", FnRequest(strScreen, "evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=" & strID, "TBLCONTROL.TranDet_GrdXml="))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(5, FnLines(arrRes(1)).Split(",").Length)
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub ModifyLoadsThenStoresTheChange(ByVal strScreen As String)
        Dim strID As String = FnId(FnCreate(strScreen, "Before"))
        ' The request says "Typed", so finding "Before" shows that loading for M replaces request
        ' fields with the stored values.
        Dim arrLoad() As String = FnRun(strScreen, "FnFetchFrmDB", FnRequest(strScreen, "evOprtnTag=M", "INT_tMiscTxnHdr.FASTxnID=" & strID, "INT_tMiscTxnHdr.Narration1=Typed"))
        Assert.Contains("<Narration1>Before</Narration1>", arrLoad(1))
        Dim arrRes() As String = FnRun(strScreen, "FnSetToDB", FnEdit(arrLoad(1), "evOprtnTag=MC", "INT_tMiscTxnHdr.Narration1=After"), "False")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("After", CStr(FnHdr(strID)("Narration1")))
    End Sub

    ' A: posted as the screen's FAS voucher, its first three lines (payment) and last two (TDS).
    <Theory>
    <InlineData("ServiceTaxTxn", "BPV,BPV,BPV,JV,JV", "STTDS")>
    <InlineData("ServiceTaxTxnCPV", "CPV,CPV,CPV,JV,JV", "STTDS")>
    <InlineData("ServiceTaxTxn_SO", "BPVSO,BPVSO,BPVSO,JVSO,JVSO", "STSO")>
    Public Sub ApprovePostsTheVoucher(ByVal strScreen As String, ByVal strTypes As String, ByVal strInitFrom As String)
        Dim strXml As String = FnCreate(strScreen, "Approved")
        Assert.Equal("P003", FnCodes(FnApprove(strScreen, strXml)))
        Dim dtFas As DataTable = FnQuery("SELECT ""VchType"", ""InitFrom"" FROM ""FAS_tDayTrans"" WHERE ""FASTxnID"" = @p0 ORDER BY ""SlNo""", FnId(strXml))
        Assert.Equal(strTypes, String.Join(",", dtFas.Rows.Cast(Of DataRow).Select(Function(r) r("VchType"))))
        Assert.Equal(strInitFrom, CStr(dtFas.Rows(0)("InitFrom")))
    End Sub

    ' N, NC and A under the TDS limit: the bank or cash line is posted with the payment, and each
    ' voucher balances.
    <Theory>
    <InlineData("ServiceTaxTxn", "BPV:0,JV:0")>
    <InlineData("ServiceTaxTxnCPV", "CPV:0,JV:0")>
    <InlineData("ServiceTaxTxn_SO", "BPVSO:0,JVSO:0")>
    Public Sub ApproveUnderTheTDSLimitPostsBalancedVouchers(ByVal strScreen As String, ByVal strBalances As String)
        ' ACC003 is under the TDS limit; NC saves the XML that this N fetch worked out, so the
        ' stored voucher carries that party's lines.
        Dim strNew As String = FnRun(strScreen, "FnFetchFrmDB", FnRequest(strScreen, "INT_tMiscTxnHdr.AcctID1=ACC003", "TBLCONTROL.TranDet_GrdXml="))(1)
        Dim strXml As String = FnRun(strScreen, "FnSetToDB", FnEdit(strNew, "evOprtnTag=NC"), "False")(1)
        Assert.Equal("P003", FnCodes(FnApprove(strScreen, strXml)))
        ' The casts let PostgreSQL sum Dr minus Cr per voucher type, which is 0 when the voucher
        ' balances; ORDER BY 1 sorts the "type:balance" strings, so BPV, CPV or BPVSO come before
        ' JV or JVSO.
        Dim dtFas As DataTable = FnQuery("SELECT ""VchType"" || ':' || SUM(""DrAmt""::numeric - ""CrAmt""::numeric) FROM ""FAS_tDayTrans"" WHERE ""FASTxnID"" = @p0 GROUP BY ""VchType"" ORDER BY 1", FnId(strXml))
        Assert.Equal(strBalances, String.Join(",", dtFas.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
    End Sub

    ' The payments so far (TCumAmt) grow by an approved voucher's amount.
    <Fact>
    Public Sub ApprovedVoucherCountsInThePaymentsSoFar()
        Dim strReq As String = FnRequest("ServiceTaxTxn", "TBLCONTROL.TranDet_GrdXml=")
        Dim lngBefore As Long = CLng(FnCell(FnRun("ServiceTaxTxn", "FnFetchFrmDB", strReq)(1), "TCumAmt"))
        FnApprove("ServiceTaxTxn", FnCreate("ServiceTaxTxn", "Paid"))
        ' 1000 must be the request file's voucher amount; the check relies on no other approval
        ' happening between the two reads, which the fixture's one-after-another run ensures.
        Assert.Equal(lngBefore + 1000, CLng(FnCell(FnRun("ServiceTaxTxn", "FnFetchFrmDB", strReq)(1), "TCumAmt")))
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub RejectMarksTheVoucher(ByVal strScreen As String)
        Dim strXml As String = FnCreate(strScreen, "Rejected")
        Dim arrRes() As String = FnRun(strScreen, "FnSetToDB", FnEdit(strXml, "evOprtnTag=R", "evUsrId=U02"), "False")
        Assert.Equal("P004", FnCodes(arrRes(1)))
        Assert.Equal("Y", CStr(FnHdr(FnId(strXml))("Reject")))
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub DraftSavedThenLoaded(ByVal strScreen As String)
        Dim strNarr As String = "Draft " & strScreen
        Assert.Equal("P005", FnCodes(FnRun(strScreen, "FnSetToDB", FnRequest(strScreen, "evOprtnTag=NF", "INT_tMiscTxnHdr.Narration1=" & strNarr), "False")(1)))
        ' The closing "<" ends the match at the narration, so "Draft ServiceTaxTxn" does not also
        ' find the draft of "Draft ServiceTaxTxnCPV".
        Dim strID As String = FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""XmlStr"" LIKE @p0", "%" & strNarr & "<%").Rows(0)(0)
        Dim arrRes() As String = FnRun(strScreen, "FnFetchFrmDB", FnRequest(strScreen, "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strID))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<Narration1>" & strNarr & "</Narration1>", arrRes(1))
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub PrintGivesTheApprovedVoucherListUrl(ByVal strScreen As String)
        Dim strXml As String = FnApprove(strScreen, FnCreate(strScreen, "Printed"))
        ' The returned XML keeps the print link's query string escaped, hence the "&amp;"
        ' separators in the expected text.
        Dim arrRes() As String = FnRun(strScreen, "FnSetToDB", FnEdit(strXml, "evOprtnTag=P"), "False")
        Assert.Equal("P010", FnCodes(arrRes(1)))
        Assert.Equal("Receipt Number " & FnId(strXml), FnCell(arrRes(1), "Messages/Msg"))
        Assert.Contains("VchrType=JVP&amp;OptionType=ALL&amp;VchrDt=15-Dec-2026&amp;FromNo=" & FnId(strXml) & "&amp;", arrRes(1))
    End Sub

    ' D removes a pending voucher; an approved one stays (V099).
    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub DeleteRemovesOnlyAPendingVoucher(ByVal strScreen As String)
        Dim strPending As String = FnCreate(strScreen, "Deleted")
        ' Delete goes through FnDeleteFrmDB, not FnSetToDB; P002 marks a removed voucher.
        Assert.Equal("P002", FnCodes(FnRun(strScreen, "FnDeleteFrmDB", FnEdit(strPending, "evOprtnTag=D"))(1)))
        Assert.Equal(0, FnCount("INT_tMiscTxnHdr", "FASTxnID", FnId(strPending)))
        Dim strApproved As String = FnApprove(strScreen, FnCreate(strScreen, "Kept"))
        Assert.Equal("V099", FnCodes(FnRun(strScreen, "FnDeleteFrmDB", FnEdit(strApproved, "evOprtnTag=D"))(1)))
        Assert.Equal(1, FnCount("INT_tMiscTxnHdr", "FASTxnID", FnId(strApproved)))
    End Sub

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub ListItemsComeFromTheDatabase(ByVal strScreen As String)
        ' Screen.FnRun is called directly because FnRtnListItem returns one XML string, not the
        ' status/XML pair that the class's FnRun casts to; "CY" picks the list.
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(Screen.FnRun("OM_" & strScreen, "FnRtnListItem", FnRequest(strScreen), "CY")))
        Assert.Equal("INR", CStr(ds.Tables(0).Rows(0)("Code")))
    End Sub
End Class
