''' <summary>
''' Runs when the products change for a company with the BOM stock quantity module: each
''' assembly's buildable quantity is worked out again from its components' free stock.
''' </summary>
Friend Module BomStockAdjuster

    Friend Sub Run()
        For Each product As ProductFunctions.ProductCode In ProductFunctions.ProductCode.getProductCodes(Constants.ConnectionMode.Direct, True, False, Constants.LoadingMode.All, True)
            If product.isBom AndAlso product.components IsNot Nothing AndAlso product.components.Count > 0 Then
                product.calculateMaxAssemble()
            End If
        Next
    End Sub

End Module
