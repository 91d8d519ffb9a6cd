''' <summary>
''' Serializing this also serializes the wrapped SageDataObject, so that type must be serializable
''' as well.
''' </summary>
<Serializable()> _
Friend NotInheritable Class SageDataObjectWithHash

    Private _obj As SageDataObject

    Private _hash As UInteger

    Friend Sub New(ByVal d As SageDataObject, ByVal h As UInteger)
        SetObject(d)
        SetHash(h)
    End Sub

    Friend Function GetObject() As SageDataObject
        Return _obj
    End Function

    Friend Sub SetObject(ByVal d As SageDataObject)
        _obj = d
    End Sub

    Friend Function GetHash() As UInteger
        Return _hash
    End Function

    Friend Sub SetHash(ByVal h As UInteger)
        _hash = h
    End Sub

End Class
