Imports TTDataAccess.FRW.TTDataAccess

' Lookups of the GL enquiry's check, on the connection the screen opened under strUnqID.
Public Class clsDAL_FASGLEnquiry
    ' "-1" when the GL head exists, else "0".
    Public Function FnChkGLHead(ByVal strUnqID As String, ByVal strGLHeadId As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0", strGLHeadId))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' "-1" when the branch exists, else "0".
    Public Function FnChkBranch(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""GEN_tBranch"" WHERE ""BrID"" = @p0", strBrID))
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
