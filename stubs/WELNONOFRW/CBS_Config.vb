' Replacement for the maker's configuration class (CBS_Config), which can't be had.
' The connection string comes from CBS_Config.xml beside this assembly, overridden by the
' environment variable WELNONO_CNSTR.
Imports System.Xml

Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        Public Function GetCnStr() As String
            Try
                Dim strConn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
                If Not String.IsNullOrEmpty(strConn) Then Return strConn
                Return FnReadSetting("ConnectionString")
            Catch
                Throw
            End Try
        End Function

        ' Reads one setting of CBS_Config.xml.
        Public Shared Function FnReadSetting(ByVal strName As String) As String
            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(IO.Path.Combine(AppContext.BaseDirectory, "CBS_Config.xml"))
                Dim xmlNode As XmlNode = xmlDoc.DocumentElement.SelectSingleNode(strName)
                If xmlNode Is Nothing Then Return ""
                Return xmlNode.InnerText
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
