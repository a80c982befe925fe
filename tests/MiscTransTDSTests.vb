' The voucher jobs (MiscTransJobs) through OM_MiscTransTDS, whose credit lines are "TDS Credit".
<Collection("db")>
Public Class MiscTransTDSTests
    Inherits MiscTransJobs
    ''' <summary>
    ''' Points every inherited MiscTransJobs test at OM_MiscTransTDS, its MiscTransTDS request file
    ''' and the MISCTDS menus.
    ''' </summary>
    Protected Overrides ReadOnly Property OM As String = "OM_MiscTransTDS"
    Protected Overrides ReadOnly Property ScreenName As String = "MiscTransTDS"
    Protected Overrides ReadOnly Property Menu As String = "MISCTDS"

    <Fact>
    Public Sub CreditLinesTakeTheTDSOperation()
        Dim arrRes() As String = FnRun(OM, "FnSetToDB", FnRequest(ScreenName, "evOprtnTag=NC", "evMnuId=MISCTDS0"), "False")
        Dim strId As String = FnId(arrRes(1))
        ' Credit lines are the detail rows with TxnType 'C', and the saved one must carry
        ' operation OP112.
        Assert.Equal("OP112", CStr(FnQuery("SELECT ""OprID"" FROM ""INT_tMiscTxnDet"" WHERE ""FASTxnID"" = @p0 AND ""TxnType"" = 'C'", strId).Rows(0)(0)))
    End Sub
End Class
