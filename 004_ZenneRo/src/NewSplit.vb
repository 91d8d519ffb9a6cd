''' <summary>
''' Serializable holder pairing a split id with a record number.
''' </summary>
<Serializable>
<Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True)> _
Public Class NewSplit

    Public Property splitId As String
    Public Property recordNumber As UInt32


End Class
