Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Reports
    ' Report definitions.
    Public Class DAL_Report
        ' "-1" with the report's parameters in order (ParameterName, ParamTblName, ParameterField,
        ' ParamSection, ParamValue) as DataSet XML; "0" when it has none.
        Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strReportName As String) As String()
            Try
                Dim dsPrm As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""ParameterName"", ""ParamTblName"", ""ParameterField"", ""ParamSection"", ""ParamValue"" FROM ""RPT_tReportParam"" WHERE ""ReportName"" = @p0 ORDER BY ""ParamOrder""", strReportName)
                If dsPrm.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
                Return New String() {"-1", New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(dsPrm), ""}
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
