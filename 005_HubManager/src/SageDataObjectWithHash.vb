''' <summary>
''' A record object with the xxHash of the bytes it was built from.
''' </summary>
<Serializable>
Friend NotInheritable Class SageDataObjectWithHash

    Private ReadOnly _sdo As SageDataObject
    Private ReadOnly _hash As UInteger

    Friend Sub New(sdo As SageDataObject, hash As UInteger)
        _sdo = sdo
        _hash = hash
    End Sub

    Friend Function getHash() As UInteger
        Return _hash
    End Function

End Class
