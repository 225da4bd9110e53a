Namespace pRoMiSeCosting

    Public Class CostClass

        ' Drops and fills table StdTable with the standard cost of each material: the net price and the amount
        ' of all approved documents that take stock in, dated before the month after SelMonth/SelYear,
        ' of shop ShopID when ShopID > 0. A material's cost per small unit is TotalPrice/TotalAmount.
        Public Sub MaterialStdCost(ByVal StdTable As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As OdbcConnection)
            Dim strSql As String
            Using objCmd As New OdbcCommand("Drop Table If Exists " & StdTable, objCnn)
                objCmd.ExecuteNonQuery()
                objCmd.CommandText = "create table " & StdTable & " (MaterialID int NOT NULL, TotalPrice decimal(18,4), TotalAmount decimal(18,4))"
                objCmd.ExecuteNonQuery()

                strSql = "insert into " & StdTable & " select c.ProductID, SUM(c.ProductNetPrice), SUM(c.UnitSmallAmount)" _
                         & " from Document b, DocDetail c where b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID AND b.DocumentStatus=2" _
                         & " AND b.DocumentDate < ? AND EXISTS (select * from DocumentType a where a.DocumentTypeID=b.DocumentTypeID" _
                         & " AND a.ShopID=b.ShopID AND a.MovementInStock=1)"
                objCmd.Parameters.AddWithValue("EndDate", New Date(SelYear, SelMonth, 1).AddMonths(1))
                If ShopID > 0 Then
                    strSql = strSql & " AND b.ProductLevelID=?"
                    objCmd.Parameters.AddWithValue("ShopID", ShopID)
                End If
                objCmd.CommandText = strSql & " group by c.ProductID"
                objCmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
