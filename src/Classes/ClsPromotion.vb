Namespace ClsPromotions

    Public Class ClsPromotion

        ' Activated: -1 all, 1 the activated, 0 the deactivated. ActivePermission is the value a click on the row's link sets.
        Public Shared Function GetPromotionPriceGroup(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal Activated As Integer) As DataTable
            ' Passing -1 makes the first OR term true for every row, so one statement serves all
            ' three filters. ActivePermission is 1 - Activated, so an activated row (1) yields 0
            ' and a deactivated one yields 1. Deleted rows never come back, and ordering by
            ' PriceGroupID fixes the grid's row order.
            Dim objCmd As New MySqlCommand("SELECT PriceGroupID, PromotionPriceName, Activated, 1 - Activated AS ActivePermission, AmountType, " & _
            "PriceToDate, NPromotionBaseOn FROM promotionpricegroup WHERE Deleted = 0 AND (@Activated = -1 OR Activated = @Activated) " & _
            "ORDER BY PriceGroupID", objCnn)
            objCmd.Parameters.AddWithValue("@Activated", Activated)
            Return objDB.List(objCmd)
        End Function

        Public Shared Sub DeletePromotion(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer)
            ' The row stays in the table but drops out of GetPromotionPriceGroup. An ID that
            ' matches nothing updates no row and raises no error.
            Dim objCmd As New MySqlCommand("UPDATE promotionpricegroup SET Deleted = 1 WHERE PriceGroupID = @PriceGroupID", objCnn)
            objCmd.Parameters.AddWithValue("@PriceGroupID", PriceGroupID)
            objCmd.ExecuteNonQuery()
        End Sub

        Public Shared Sub ActivatePromotion(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer, ByVal Value As Integer)
            ' Value is stored as passed, so the 0 or 1 that the list's ActivePermission carries
            ' becomes the new flag directly.
            Dim objCmd As New MySqlCommand("UPDATE promotionpricegroup SET Activated = @Value WHERE PriceGroupID = @PriceGroupID", objCnn)
            objCmd.Parameters.AddWithValue("@Value", Value)
            objCmd.Parameters.AddWithValue("@PriceGroupID", PriceGroupID)
            objCmd.ExecuteNonQuery()
        End Sub

    End Class

End Namespace
