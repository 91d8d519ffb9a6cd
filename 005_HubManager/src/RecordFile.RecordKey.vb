Partial Public NotInheritable Class RecordFile

    Partial Public NotInheritable Class RecordKey

        ''' <summary>
        ''' This Function and Sub share a name as overloads: called with no argument it reads the
        ''' first-level key, and with a value it sets that key.
        ''' </summary>
        Public Function item1stLevelKey() As Integer
            Return _key1
        End Function

        Public Sub item1stLevelKey(value As Integer)
            _key1 = value
        End Sub

        ''' <summary>
        ''' Works the same way for the second-level key, which is kept in _key2 apart from _key1.
        ''' </summary>
        Public Function item2ndLevelKey() As Integer
            Return _key2
        End Function

        Public Sub item2ndLevelKey(value As Integer)
            _key2 = value
        End Sub

    End Class

End Class
