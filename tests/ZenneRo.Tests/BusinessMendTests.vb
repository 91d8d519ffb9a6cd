''' <summary>Product lookups and line checks of the business functions, on data set in memory.</summary>
<Collection("AreaC shared caches")>
Public Class BusinessMendTests

    <Fact>
    Public Sub AnUpdatedProductIsWhatALookupByCodeReturns()
        SetupDataFunctions.SetupData.setSetupData(New SetupDataFunctions.SetupData With {.STOCK_QTYDP = 2, .STOCK_UNITDP = 2})
        Dim widget As New ProductFunctions.ProductCode With {.STOCK_CODE = "WIDGET", .DESCRIPTION = "Old"}
        ProductFunctions.ProductCode.setProductCodes(New List(Of ProductFunctions.ProductCode) From {widget}, True)

        Dim updated As New ProductFunctions.ProductCode With {.STOCK_CODE = "WIDGET", .DESCRIPTION = "New", .fullyLoaded = True}
        ProductFunctions.ProductCode.updateProductCode(updated)

        Assert.Equal("New", ProductFunctions.ProductCode.getProductInfoFromList("WIDGET").DESCRIPTION)
    End Sub

    <Fact>
    Public Sub ALineWithNoForeignRateIsCheckedAtRateOne()
        Dim line = New LineItemFunctions.LineItem(New SalesInvoiceFunctions.Invoice With {.ACCOUNT_REF = "STD"})
        line.FULL_NET_AMOUNT = 100D
        line.BASE_FULL_NET = 100D
        line.FOREIGN_RATE = 0D

        Assert.False(line.hasRoundingError)
    End Sub

End Class
