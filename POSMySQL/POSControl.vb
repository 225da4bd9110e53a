Namespace POSControl

    ' Runs SQL on a connection that the caller has opened.
    Public Class CDBUtil

        ''' <summary>
        ''' Wraps the query text in a command and passes it to the Friend overload, so callers
        ''' outside the assembly get a table without building commands. The connection must already
        ''' be open.
        ''' </summary>
        Public Function List(ByVal strSql As String, ByVal objCnn As OdbcConnection) As DataTable
            Return List(New OdbcCommand(strSql, objCnn))
        End Function

        ''' <summary>
        ''' Friend, so only code in this assembly can pass a command that already holds its ?
        ''' parameters, as CPreferences and CCategory do. The adapter fills a new table, which has
        ''' no rows when nothing matches.
        ''' </summary>
        Friend Function List(ByVal objCmd As OdbcCommand) As DataTable
            Dim dtResult As New DataTable
            Using objAdapter As New OdbcDataAdapter(objCmd)
                objAdapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        ''' <summary>
        ''' For statements that return no rows, such as drop, create, insert or update. The
        ''' affected-row count from ExecuteNonQuery is discarded.
        ''' </summary>
        Public Sub sqlExecute(ByVal strSql As String, ByVal objCnn As OdbcConnection)
            Using objCmd As New OdbcCommand(strSql, objCnn)
                objCmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

    Public Class GenReports
    End Class

    Public Class CPreferences

        ' The row of table Property with that id.
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As OdbcConnection) As DataTable
            ' ODBC parameters are positional: each ? takes the value added in the same order, and
            ' the names passed to AddWithValue serve only as labels.
            Dim objCmd As New OdbcCommand("select * from Property where PropertyID=?", objCnn)
            objCmd.Parameters.AddWithValue("PropertyID", PropertyID)
            Return New CDBUtil().List(objCmd)
        End Function

    End Class

    Public Class CCategory

        ' The DocumentType rows of that shop, computer, document type and language.
        Public Function GetDocType(ByVal ShopID As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As OdbcConnection) As DataTable
            ' The four AddWithValue calls must stay in the same order as the four ? in the where
            ' clause, or the values would land on the wrong columns.
            Dim objCmd As New OdbcCommand("select * from DocumentType where ShopID=? AND ComputerID=? AND DocumentTypeID=? AND LangID=?", objCnn)
            objCmd.Parameters.AddWithValue("ShopID", ShopID)
            objCmd.Parameters.AddWithValue("ComputerID", ComputerID)
            objCmd.Parameters.AddWithValue("DocumentTypeID", DocumentTypeID)
            objCmd.Parameters.AddWithValue("LangID", LangID)
            Return New CDBUtil().List(objCmd)
        End Function

    End Class

End Namespace
