''' <summary>
''' Runs the ReadyForEOD save on a branch, which checks for items still open on its business day.
''' When none are found, it answers P034 and writes EODReady 'Y' to FAS_tBrEODStatus. Each failing
''' check adds its own V code, and the status row is then not written. Tests seed their open items
''' through FnQuery and then read the result codes and the status table.
''' </summary>
<Collection("db")>
Public Class ReadyForEODTests
    ''' <summary>
    ''' Returns the branch's status rows. An empty table means the branch was never marked ready.
    ''' </summary>
    Private Function FnStatus(ByVal strBrId As String) As DataTable
        Return FnQuery("SELECT ""EODReady"" FROM ""FAS_tBrEODStatus"" WHERE ""BrID"" = @p0", strBrId)
    End Function

    <Fact>
    Public Sub BranchWithNothingOpenIsMarkedReady()
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnSetToDB", FnRequest("ReadyForEOD", "TBLCONTROL.BrId=103"), "False")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P034", FnCodes(arrRes(1)))
        Assert.Contains("Branch 103 is ready for end of day", arrRes(1))
        Assert.Equal("Y", CStr(FnStatus("103").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub EachCheckReportsItsOpenItem()
        ' Seeds branch 901 with a row in each checked table: an account row, an unapproved ledger
        ' header by U02, cashier, vault and other same-day rows, a sundry amount of 7 and a GL
        ' balance row whose figures 10 and 9 differ.
        FnQuery("INSERT INTO ""SAM_tAcctMst"" VALUES (@p0, '901SB1', -1);" &
              "INSERT INTO ""INT_tInstLdgrHdr"" (""OprBrID"", ""BusnsDt"", ""InsGrpID"", ""CrtdBy"") VALUES (@p0, @p1, 'G901', 'U02');" &
              "INSERT INTO ""CSH_tCashier"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1); INSERT INTO ""CSH_tVault"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1);" &
              "INSERT INTO ""SAM_tPayOrder"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1); INSERT INTO ""SAM_tChqBkReq"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1);" &
              "INSERT INTO ""SAM_tRemittance"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1); INSERT INTO ""SAM_tInwClg"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1);" &
              "INSERT INTO ""DEP_tTxn"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1); INSERT INTO ""SAM_tSundry"" (""BrID"", ""Amount"") VALUES (@p0, 7);" &
              "INSERT INTO ""IBT_tTxn"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1); INSERT INTO ""FAM_tAssetDepr"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1);" &
              "INSERT INTO ""IWOW_tClgInst"" (""BrID"", ""BusnsDt"") VALUES (@p0, @p1);" &
              "INSERT INTO ""REM_tGLBal"" VALUES (@p0, @p1, '501023', 'Pay orders', 10, 9); SELECT 1", "901", "15-Dec-2026")
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnSetToDB", FnRequest("ReadyForEOD", "TBLCONTROL.BrId=901"), "False")
        ' P033 is followed by thirteen V codes in a fixed order, one per seeded item.
        Assert.Equal("P033,V148,V215,V234,V216,V219,V146,V147,V235,V244,V300,V403,V569,V574", FnCodes(arrRes(1)))
        ' The unapproved-ledger message lists InsGrpID and CrtdBy joined by '|' (here G901|U02).
        ' The GL mismatch line shows head and name joined by ' -- '.
        Assert.Contains("1 unapproved ledger transaction(s) of the day\nTranscation ID is G901|U02", arrRes(1))
        Assert.Contains("\n501023 -- Pay orders", arrRes(1))
        Assert.Contains("The branch vault is not closed", arrRes(1))
        Assert.Equal(0, FnStatus("901").Rows.Count)
    End Sub

    <Fact>
    Public Sub AGLBalanceMismatchAloneKeepsTheBranchFromReady()
        ' Only the GL balance row (10 against 9) is seeded for branch 902, yet V574 alone
        ' withholds P034 and the status row.
        FnQuery("INSERT INTO ""REM_tGLBal"" VALUES (@p0, @p1, '501023', 'Pay orders', 10, 9); SELECT 1", "902", "15-Dec-2026")
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnSetToDB", FnRequest("ReadyForEOD", "TBLCONTROL.BrId=902"), "False")
        Assert.DoesNotContain("P034", FnCodes(arrRes(1)))
        Assert.Contains("V574", FnCodes(arrRes(1)))
        Assert.Equal(0, FnStatus("902").Rows.Count)
    End Sub

    <Fact>
    Public Sub ARejectedAndDeletedVoucherLeavesTheBranchReady()
        ' A voucher that is rejected and then deleted leaves nothing open on branch 104, so the
        ' later check passes with P034.
        Dim strQueued As String = FnRun("OM_MiscTrans", "FnSetToDB", FnRequest("MiscTrans", "evOprtnTag=NC", "evBrId=104", "evBrID=104"), "False")(1)
        Assert.Equal("P004", FnCodes(FnRun("OM_MiscTrans", "FnSetToDB", FnEdit(strQueued, "evOprtnTag=R", "evUsrId=U02"), "False")(1)))
        Assert.Equal("P002", FnCodes(FnRun("OM_MiscTrans", "FnDeleteFrmDB", FnEdit(strQueued, "evOprtnTag=D"))(1)))
        Assert.Equal("P034", FnCodes(FnRun("OM_ReadyForEOD", "FnSetToDB", FnRequest("ReadyForEOD", "TBLCONTROL.BrId=104"), "False")(1)))
    End Sub

    <Fact>
    Public Sub EmptyBranchIsRefusedByTheKeyValidation()
        ' An empty BrId fails key validation with status '0' and V002 alone.
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnSetToDB", FnRequest("ReadyForEOD", "TBLCONTROL.BrId="), "False")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002", FnCodes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub InitPageSeedsBranchAndBusinessDate()
        ' InitPage copies evBrId into BrId and OprBrID, sets Freq to D and copies evBusnsDt into
        ' BusnsDt, in exactly that element order.
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnInitPage", FnRequest("ReadyForEOD", "evBrId=102", "evBusnsDt=16-Dec-2026"))
        Assert.Contains("<BrId>102</BrId><OprBrID>102</OprBrID><Freq>D</Freq><BusnsDt>16-Dec-2026</BusnsDt>", arrRes(1))
    End Sub

    <Fact>
    Public Sub FetchReturnsTheScreen()
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnFetchFrmDB", FnRequest("ReadyForEOD", "evOprtnTag=N"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<BrId>101</BrId>", arrRes(1))
    End Sub

    <Fact>
    Public Sub UIEventReturnsTheScreen()
        ' A Freq OnChange event returns the screen with the changed frequency W kept.
        Dim arrRes() As String = FnRun("OM_ReadyForEOD", "FnCallFrmUIEvent", FnRequest("ReadyForEOD", "TBLCONTROL.Freq=W"), "Freq", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<Freq>W</Freq>", arrRes(1))
    End Sub

    <Fact>
    Public Sub FrequencyListComesFromTheDatabase()
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_ReadyForEOD", "FnRtnListItem", FnRequest("ReadyForEOD"), "FREQ")))
        ' The FREQ list returns six rows.
        Assert.Equal(6, ds.Tables(0).Rows.Count)
    End Sub
End Class
