Partial Module DataObjects

    ''' <summary>
    ''' Declares no members, so an instance carries no data of its own.
    ''' </summary>
    Friend NotInheritable Class EmptyDataObject
    End Class

    Partial Friend NotInheritable Class ContactDataObject
        Inherits HubManager.SageDataObject

        Private recordNumberValue As String

        Public Sub New()
            ' The constructor passes Nothing to SetRecordNumber, so no record number is supplied
            ' when the object is created.
            SetRecordNumber(Nothing)
        End Sub
    End Class

    Partial Friend NotInheritable Class CompanyDataObject
        Inherits HubManager.SageDataObject

        Private recordNumberValue As String

        Public Sub New()
            ' Starts with Nothing, the same way as the contact object's constructor.
            SetRecordNumber(Nothing)
        End Sub
    End Class
End Module
