Partial Module DataObjects

    Friend NotInheritable Class EmptyDataObject
    End Class

    Partial Friend NotInheritable Class ContactDataObject
        Inherits HubManager.SageDataObject

        Private recordNumberValue As String

        Public Sub New()
            ko(Nothing)
        End Sub
    End Class

    Partial Friend NotInheritable Class CompanyDataObject
        Inherits HubManager.SageDataObject

        Private recordNumberValue As String

        Public Sub New()
            kq(Nothing)
        End Sub
    End Class
End Module
