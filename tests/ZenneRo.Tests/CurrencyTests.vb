''' <summary>
''' The currency list the service keeps: the base currency and lists handed out before a reload.
''' </summary>
Public Class CurrencyTests

    <Fact>
    Public Sub BaseCurrencyIsFoundByItsIdWhenABlankRowComesFirst()
        ' The setup names the base currency by id 2. The list puts a row with an empty code
        ' between GBP and EUR, and the lookup must still return the row whose id is 2.
        SetupDataFunctions.SetupData.setSetupData(New SetupDataFunctions.SetupData With {.BASE_CURRENCY = 2})
        CurrencyFunctions.Currency.setCurrencies(New List(Of CurrencyFunctions.Currency) From {
            New CurrencyFunctions.Currency With {.id = 0, .CODE = "GBP"},
            New CurrencyFunctions.Currency With {.id = 1, .CODE = ""},
            New CurrencyFunctions.Currency With {.id = 2, .CODE = "EUR"}})

        Assert.Equal("EUR", CurrencyFunctions.Currency.getBaseCurrency().CODE)
    End Sub

    <Fact>
    Public Sub AListHandedOutKeepsItsCurrenciesWhenTheCacheIsReloaded()
        CurrencyFunctions.Currency.setCurrencies(New List(Of CurrencyFunctions.Currency) From {New CurrencyFunctions.Currency With {.id = 0, .CODE = "GBP"}})
        ' The list is taken before the reload. The next setCurrencies call replaces the cache, and
        ' the assertion shows that this does not change a list already handed out.
        Dim handedOut As List(Of CurrencyFunctions.Currency) = CurrencyFunctions.Currency.getCurrencies(Constants.ConnectionMode.Normal, False)

        CurrencyFunctions.Currency.setCurrencies(New List(Of CurrencyFunctions.Currency) From {New CurrencyFunctions.Currency With {.id = 0, .CODE = "USD"}})

        ' The answer is GBP, not USD, because the handed-out list still holds the currency it had
        ' before the reload.
        Assert.Equal("GBP", handedOut.Single().CODE)
    End Sub

End Class
