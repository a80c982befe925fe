' Replacement for the maker's data-access framework (TTDataAccess), which can't be had.
' It keeps one shared registry of open PostgreSQL connections and transactions keyed by the
' request's unique id, so every layer that receives only the key finds the same connection.
Imports Npgsql

Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon
        ' Every spelling the screens use, valued as System.Data.IsolationLevel.
        Public Enum UdtTransactionLevel
            ReadCommitted = 4096
            ReadCommited = 4096
            READ_COMMITTED = 4096
            DB_TRANS_READ_COMMITTED = 4096
            AsReadCommitted = 4096
            DA_TXNISOLATIONREADCOMMITED = 4096
            RepeatableRead = 65536
            RepRead = 65536
            Serializable = 1048576
            DBTransSerializable = 1048576
        End Enum

        Private Shared ReadOnly objConns As New Dictionary(Of String, NpgsqlConnection)
        Private Shared ReadOnly objTrans As New Dictionary(Of String, NpgsqlTransaction)

        ' Creating a key that is already open reuses its connection.
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
            Try
                If Not objConns.ContainsKey(strUnqID) Then
                    Dim objCon As New NpgsqlConnection(strConn)
                    objCon.Open()
                    objConns(strUnqID) = objCon
                End If
                Return True
            Catch
                Throw
            End Try
        End Function

        Public Function FuncBeginTransaction(ByVal strUnqID As String, Optional ByVal TxnLevel As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
            Try
                If Not objTrans.ContainsKey(strUnqID) Then
                    objTrans(strUnqID) = objConns(strUnqID).BeginTransaction(CType(TxnLevel, IsolationLevel))
                End If
                Return True
            Catch
                Throw
            End Try
        End Function

        Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
            Return FnEndTransaction(strUnqID, True)
        End Function

        ' Without an open transaction this does nothing.
        Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
            Return FnEndTransaction(strUnqID, False)
        End Function

        ' Closing a key that is not open (or no key) does nothing; an open transaction is rolled back.
        Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
            Try
                strUnqID = If(strUnqID, "")
                FnEndTransaction(strUnqID, False)
                If objConns.ContainsKey(strUnqID) Then
                    objConns(strUnqID).Dispose()
                    objConns.Remove(strUnqID)
                End If
                Return True
            Catch
                Throw
            End Try
        End Function

        Private Function FnEndTransaction(ByVal strUnqID As String, ByVal blnCommit As Boolean) As Boolean
            Try
                Dim objTxn As NpgsqlTransaction = Nothing
                If Not objTrans.Remove(strUnqID, objTxn) Then Return True
                If blnCommit Then objTxn.Commit() Else objTxn.Rollback()
                objTxn.Dispose()
                Return True
            Catch
                Throw
            End Try
        End Function

        ' Runs parameterised SQL (values bound to @p0, @p1, ...) on the key's connection, inside its
        ' transaction when one is open. Each result set comes back as Table, Table1, ...; text
        ' cells that are NULL come back as "".
        Public Shared Function FuncExecuteDataSet(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray objValues() As Object) As DataSet
            Try
                Dim dsRes As New DataSet
                Using objAdp As New NpgsqlDataAdapter(FnCommand(strUnqID, strSql, objValues))
                    objAdp.Fill(dsRes)
                End Using
                Return WELNONOFRW.FRW.TTDeveloper.StrManip.FnNullToEmpty(dsRes)
            Catch
                Throw
            End Try
        End Function

        ' Runs parameterised SQL and returns the number of rows it touched.
        Public Shared Function FuncExecuteNonQuery(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray objValues() As Object) As Integer
            Try
                Using objCmd = FnCommand(strUnqID, strSql, objValues)
                    Return objCmd.ExecuteNonQuery()
                End Using
            Catch
                Throw
            End Try
        End Function

        Private Shared Function FnCommand(ByVal strUnqID As String, ByVal strSql As String, ByVal objValues() As Object) As NpgsqlCommand
            Dim objTxn As NpgsqlTransaction = Nothing
            objTrans.TryGetValue(strUnqID, objTxn)
            Dim objCmd As New NpgsqlCommand(strSql, objConns(strUnqID), objTxn)
            For intI As Integer = 0 To objValues.Length - 1
                objCmd.Parameters.AddWithValue("p" & intI, If(objValues(intI), DBNull.Value))
            Next
            Return objCmd
        End Function
    End Class
End Namespace
