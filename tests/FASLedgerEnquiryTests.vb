''' <summary>
''' Checks OM_FASLedgerEnquiry. Init returns the default account, and fetch accepts a good request
''' with or without tag E. An unknown account and an unknown head are each refused, and the CY list
''' is read from the database.
''' </summary>
<Collection("db")>
Public Class FASLedgerEnquiryTests
    <Fact>
    Public Sub InitPageReturnsTheScreen()
        Dim arrRes() As String = FnRun("OM_FASLedgerEnquiry", "FnInitPage", FnRequest("FASLedgerEnquiry"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<AcctID>101SB001</AcctID>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ViewPassesAGoodRequest()
        Dim arrRes() As String = FnRun("OM_FASLedgerEnquiry", "FnFetchFrmDB", FnRequest("FASLedgerEnquiry"), "False")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("", FnCodes(arrRes(1)))
        arrRes = FnRun("OM_FASLedgerEnquiry", "FnFetchFrmDB", FnRequest("FASLedgerEnquiry", "evOprtnTag=E"), "False")
        Assert.Equal("-1", arrRes(0))
    End Sub

    <Fact>
    Public Sub UnknownAccountAndHeadAreRefused()
        Dim arrRes() As String = FnRun("OM_FASLedgerEnquiry", "FnFetchFrmDB", FnRequest("FASLedgerEnquiry", "TBLCONTROL.GLHeadId=999999", "TBLCONTROL.AcctID=NOSUCH"), "False")
        Assert.Equal("0", arrRes(0))
        ' Both bad fields are reported, one V017 each, and the message part names AcctID.
        Assert.Equal("V017,V017", FnCodes(arrRes(1)))
        Assert.Contains("AcctID", arrRes(1).Substring(arrRes(1).IndexOf("<Messages>")))
    End Sub

    <Fact>
    Public Sub ListItemsComeFromTheDatabase()
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_FASLedgerEnquiry", "FnRtnListItem", FnRequest("FASLedgerEnquiry"), "CY")))
        ' List code CY gives two rows.
        Assert.Equal(2, ds.Tables(0).Rows.Count)
    End Sub
End Class
