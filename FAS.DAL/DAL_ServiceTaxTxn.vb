Imports TTDataAccess.FRW.TTDataAccess

' The service-tax vouchers (OM_ServiceTaxTxn): the base voucher's tables, plus the party's service
' tax and TDS figures (FAS_tSTTerms, FAS_tSTCumPmt) and the voucher lines they give.
Public Class DAL_ServiceTaxTxn
    Inherits DAL_MiscTrans

    ' One row "Table" of the terms of the party (GL head, account) for a whole-number amount:
    ' STAmt = amount x eligible % x ST %, TDSAmt = amount x TDS % once the payments so far
    ' (TCumAmt: the opening figure of FAS_tSTCumPmt plus the party's approved vouchers) plus the
    ' amount pass TLimit; both rounded to whole numbers. GST is given back
    ' (no GST column when none is passed, as from OM_ServiceTaxTxn_SO).
    Public Function FnGetSTDET(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGLHeadID As String, ByVal strAmt As String, Optional ByVal strGST As String = Nothing) As String()
        Try
            Dim dsRes As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT COALESCE(t.""STApp"", 'N') AS ""STApp"", COALESCE(t.""STRegNo"", '') AS ""STRegNo"", COALESCE(t.""STPercent"", 0)::text AS ""STPercent"", @p2 AS ""STGrossAmt"", " &
                "COALESCE(t.""STEligiblePercentage"", 0)::text AS ""STEligiblePercentage"", (CASE WHEN t.""STApp"" = 'Y' THEN round(@p2::numeric * " &
                "t.""STEligiblePercentage"" * t.""STPercent"" / 10000) ELSE 0 END)::bigint::text AS ""STAmt"", " &
                "COALESCE(t.""TDSApp"", 'N') AS ""TDSApp"", COALESCE(t.""TDSPANNo"", '') AS ""TDSPANNo"", COALESCE(t.""TDSPercent"", 0)::text AS ""TDSPercent"", " &
                "(CASE WHEN t.""TDSApp"" = 'Y' AND COALESCE(c.""CumAmt"", 0) + @p2::numeric > t.""TLimit"" THEN round(@p2::numeric * t.""TDSPercent"" / 100) ELSE 0 END)::bigint::text AS ""TDSAmt"", " &
                "COALESCE(t.""TLimit"", 0)::text AS ""TLimit"", COALESCE(c.""CumAmt"", 0)::text AS ""TCumAmt""" & If(strGST Is Nothing, "", ", @p3 AS ""GST""") &
                " FROM (SELECT @p0 AS ""GLHeadID"", @p1 AS ""AcctID"") k LEFT JOIN ""FAS_tSTTerms"" t USING (""GLHeadID"", ""AcctID""), LATERAL (SELECT " &
                "COALESCE((SELECT ""CumAmt"" FROM ""FAS_tSTCumPmt"" WHERE ""AcctID"" = k.""AcctID""), 0) + " &
                "COALESCE((SELECT SUM(""cashamt""::numeric) FROM ""INT_tMiscTxnHdr"" WHERE ""AcctID1"" = k.""AcctID"" AND ""Approve"" = 'Y'), 0) AS ""CumAmt"") c",
                strGLHeadID, strAcctID, strAmt, strGST)
            Return New String() {"-1", objTTDepr.FnDSToXML(dsRes), ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The voucher's lines: party debit strAmount1 (amount - TDS), service tax debit strSTAmt,
    ' bank or cash credit strAmount (amount + ST - TDS), then the TDS journal (party debit, TDS
    ' payable credit strTDSAmt). With service tax all five lines are given, else lines of no
    ' amount are left out.
    Public Function FnGetGLHead_BVP_ST(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strGLHeadID As String, ByVal strAmount As String, ByVal strTDSAmt As String, ByVal strBrID As String, ByVal strValueDt As String, ByVal strAcctID As String, ByVal strNarration As String, ByVal strSTAmt As String, ByVal strAmount1 As String, ByVal strTaxGL As String, ByVal strTaxGLAmt As String, Optional ByVal strGST As String = Nothing) As String()
        Try
            Return FnGetSTLines(strUnqID, strMnuID, strGLHeadID, strAcctID, strBrID, strValueDt, strNarration, strAmount1, strSTAmt, strAmount, strTDSAmt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' New grid rows of the lines above, the bank or cash line being the menu's (FAS_tMnuGLHead)
    ' in its head's currency; "0" when the party has no terms.
    Protected Function FnGetSTLines(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strGLHeadID As String, ByVal strAcctID As String, ByVal strBrID As String, ByVal strValueDt As String, ByVal strNarration As String, ByVal strPartyAmt As String, ByVal strSTAmt As String, ByVal strBankAmt As String, ByVal strTDSAmt As String) As String()
        Dim dsRes As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT '' AS ""TxnInsGrpSlNo"", '' AS ""TxnIDHdr"", @p3 AS ""BrID"", v.""PrdID"", v.""AcctID"", v.""GLHeadID"", v.""TxnType"", " &
            "CASE v.""TxnType"" WHEN 'Debit' THEN v.""Amt"" ELSE '0' END AS ""DrAmt"", CASE v.""TxnType"" WHEN 'Credit' THEN v.""Amt"" ELSE '0' END AS ""CrAmt"", g.""CyId"" AS ""TxnCyID"", " &
            "@p4 AS ""ValueDt"", @p5 AS ""Narration"", m.""OptiontypeId"" AS ""OptnTypeID"", '' AS ""BOID"", 'NI' AS ""GrdRecStatus"" " &
            "FROM ""FAS_tMnuGLHead"" m JOIN ""FAS_tGLHead"" g ON g.""GLHeadId"" = m.""GlHeadID"" JOIN ""FAS_tSTTerms"" t ON t.""GLHeadID"" = @p1 AND t.""AcctID"" = @p2, " &
            "LATERAL (VALUES (1, t.""PrdID"", @p2, @p1, 'Debit', @p6), (2, t.""PrdID"", '', t.""STGLHeadID"", 'Debit', @p7), (3, m.""PrdID"", m.""AcctID"", m.""GlHeadID"", 'Credit', @p8), " &
            "(4, t.""PrdID"", @p2, @p1, 'Debit', @p9), (5, t.""PrdID"", '', t.""TDSGLHeadID"", 'Credit', @p9)) v(""SlNo"", ""PrdID"", ""AcctID"", ""GLHeadID"", ""TxnType"", ""Amt"") " &
            "WHERE m.""MnuID"" = @p0 AND (v.""Amt""::numeric > 0 OR @p7::numeric > 0) ORDER BY v.""SlNo""",
            strMnuID, strGLHeadID, strAcctID, strBrID, strValueDt, strNarration, strPartyAmt, strSTAmt, strBankAmt, strTDSAmt)
        If dsRes.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
        Return New String() {"-1", objTTDepr.FnDSToXML(dsRes), ""}
    End Function
End Class

' Cash payment vouchers with service tax: the same figures and lines, on cash.
Public Class DAL_ServiceTaxTxnCPV
    Inherits DAL_ServiceTaxTxn
End Class

' Service-tax vouchers of OM_ServiceTaxTxn_SO, which takes the lines without service tax from
' FnGetGLHead_BVP.
Public Class DAL_ServiceTaxTxn_SO
    Inherits DAL_ServiceTaxTxn

    ' The lines of a voucher without service tax: party debit and bank credit strAmount
    ' (amount - TDS), then the TDS journal.
    Public Overloads Function FnGetGLHead_BVP(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strGLHeadID As String, ByVal strAmount As String, ByVal strTDSAmt As String, ByVal strBrID As String, ByVal strValueDt As String, ByVal strAcctID As String, ByVal strNarration As String, ByVal strTaxGL As String, ByVal strTaxGLAmt As String) As String()
        Try
            Return FnGetSTLines(strUnqID, strMnuID, strGLHeadID, strAcctID, strBrID, strValueDt, strNarration, strAmount, "0", strAmount, strTDSAmt)
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
