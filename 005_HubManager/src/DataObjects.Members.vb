Partial Module DataObjects

    Partial Friend NotInheritable Class ContactDataObject

        ''' <summary>
        ''' Stores the record number as text: Nothing stays Nothing, and any other value goes
        ''' through CStr, so 7 becomes "7".
        ''' </summary>
        Friend Sub SetRecordNumber(value As Object)
            recordNumberValue = If(value Is Nothing, Nothing, CStr(value))
        End Sub

        Public Overrides Function toCode() As String
            Return recordNumberValue
        End Function

        ''' <summary>
        ''' A missing or empty number gives 0; otherwise CInt parses the stored text, so "12" gives
        ''' 12, and text that is not a number throws.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Return If(String.IsNullOrEmpty(recordNumberValue), 0, CInt(recordNumberValue))
        End Function

        ''' <summary>
        ''' The contact code is just the record number text that toCode returns.
        ''' </summary>
        Friend Function GetContactCode() As String
            Return toCode()
        End Function
    End Class

    Partial Friend NotInheritable Class CompanyDataObject

        ''' <summary>
        ''' Works like the contact version: Nothing stays Nothing, and anything else becomes text
        ''' through CStr.
        ''' </summary>
        Friend Sub SetRecordNumber(value As Object)
            recordNumberValue = If(value Is Nothing, Nothing, CStr(value))
        End Sub

        Public Overrides Function toCode() As String
            Return recordNumberValue
        End Function

        ''' <summary>
        ''' Same rule as for contacts: empty gives 0, "12" gives 12.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Return If(String.IsNullOrEmpty(recordNumberValue), 0, CInt(recordNumberValue))
        End Function

        Friend Function GetCompanyCode() As String
            Return toCode()
        End Function
    End Class

End Module
