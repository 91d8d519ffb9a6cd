''' <summary>
''' Serializable transfer object for one contact's name, email and two phone numbers.
''' </summary>
<Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class ContactTO
    Public Property actId As String
    Public Property firstName As String
    Public Property surname As String
    Public Property emailAddress As String
    Public Property contactNumber As String
    Public Property contactNumber2 As String

    ''' <summary>
    ''' Joins five fields with single spaces. A Nothing field becomes empty but its spaces remain.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return firstName & " " & surname & " " & emailAddress & " " & contactNumber & " " & contactNumber2
    End Function
End Class
