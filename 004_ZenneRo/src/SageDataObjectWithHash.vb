''' <summary>
''' Pairs a SageDataObject with an unsigned 32-bit hash in one serializable holder; the constructor
''' fills both through their setters, and either value can be replaced later on its own.
''' </summary>
<Serializable()> _
Friend NotInheritable Class SageDataObjectWithHash

    Private _obj As SageDataObject

    Private _hash As UInteger

    Friend Sub New(ByVal dataObject As SageDataObject, ByVal hash As UInteger)
        SetObject(dataObject)
        SetHash(hash)
    End Sub

    Friend Function GetObject() As SageDataObject
        Return _obj
    End Function

    Friend Sub SetObject(ByVal dataObject As SageDataObject)
        _obj = dataObject
    End Sub

    Friend Function GetHash() As UInteger
        Return _hash
    End Function

    Friend Sub SetHash(ByVal hash As UInteger)
        _hash = hash
    End Sub

End Class
