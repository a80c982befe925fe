Namespace OM_Reports
    ' The report viewer's part: the URL the UI opens. The report server renders it.
    Public Class Report
        ' Setting ReportServerUrl, "?/" and the report name, then "&name=value" per parameter.
        Public Function ViewReport(ByVal strUnqID As String, ByVal strReportName As String, ByVal strUsrID As String, ByVal arrParams() As String, Optional ByVal objP5 As Object = Nothing, Optional ByVal objP6 As Object = Nothing) As String
            Try
                Dim strUrl As String = WELNONOFRW.FRW.CBS_Config.CBS_Config.FnReadSetting("ReportServerUrl") & "?/" & Uri.EscapeDataString(strReportName)
                For Each strParam As String In arrParams
                    strUrl &= "&" & String.Join("=", strParam.Split("="c, 2).Select(Function(s) Uri.EscapeDataString(s)))
                Next
                Return strUrl
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
