' Holds the two pricing exception types, each with an empty and a message constructor, and a
' shared holder for price lists and prices.
Imports AdvantageCommonCode
Imports Act.Shared.Collections

Imports System.Web

Partial Public Module PriceFunctions


#Region "Exception Classes"

    Friend NotInheritable Class PriceCalculationException
        Inherits Exception

        Sub New()
        End Sub

        Sub New(msg As String)
            MyBase.New(msg)
        End Sub

    End Class

#End Region

    Friend NotInheritable Class PriceListCache

        Private Shared currentMode As Constants.ConnectionMode = Nothing
        ''' <summary>
        ''' Both shared lists start as Nothing, so anything reading them must handle Nothing until a
        ''' list has been assigned.
        ''' </summary>
        Friend Shared PriceLists As List(Of PriceList) = Nothing
        Friend Shared Prices As List(Of Price) = Nothing

    End Class

#Region "Exception Classes"

    Friend NotInheritable Class PriceLookupException
        Inherits Exception

        Sub New()
        End Sub

        Sub New(msg As String)
            MyBase.New(msg)
        End Sub

    End Class

#End Region

End Module

#Region "Exception Classes"

#End Region

#Region "Wrapper Classes"

#End Region
