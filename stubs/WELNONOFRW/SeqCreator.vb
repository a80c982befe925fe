' Replacement for the maker's sequence creator (TTSeqCreator), which can't be had.
' One sequence per purpose in FRW_tSeq, shared by all branches; the answers are DataSet XML with one row.
Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
        Private objTTDepr As New TTDeveloper.StrManip

        ' Proposes the next value (column Value) without advancing the sequence.
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Try
                Return objTTDepr.FnDSToXML(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT (COALESCE(MAX(""LastValue""), 0) + 1)::text AS ""Value"" FROM ""FRW_tSeq"" WHERE ""Purpose"" = @p0", strPurpose))
            Catch
                Throw
            End Try
        End Function

        ' Reserves the proposed value; when it was taken meanwhile, the next free one is given
        ' instead and Changed is "1".
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strExtra As String = "", Optional ByVal strBrID As String = "") As String
            Try
                Return objTTDepr.FnDSToXML(DAComCon.FuncExecuteDataSet(strUnqID, "INSERT INTO ""FRW_tSeq"" AS s (""Purpose"", ""LastValue"") VALUES (@p0, GREATEST(@p1, 1)) ON CONFLICT (""Purpose"") DO UPDATE SET ""LastValue"" = " & _
                "GREATEST(s.""LastValue"" + 1, @p1) RETURNING ""LastValue""::text AS ""Value"", CASE WHEN ""LastValue"" = @p1 THEN '0' ELSE '1' END AS ""Changed""", strPurpose, CLng(Val(strCurVal))))
            Catch
                Throw
            End Try
        End Function
    End Class

    ' Created by two screens, which call none of its members.
    Public Class clsDAL_SeqCreator
    End Class
End Namespace
