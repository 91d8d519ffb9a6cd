Imports MySql.Data.MySqlClient

''' <summary>
''' An error that Crud recorded instead of throwing, with the field it concerns where there is one.
''' </summary>
Public Class CrudError
    Private ReadOnly _fieldName As String
    Private ReadOnly _error As Exception

    Public ReadOnly Property concatenatedError As String
        Get
            Return If(_fieldName Is Nothing, _error.Message, _fieldName & " - " & _error.Message)
        End Get
    End Property

    Public Sub New(ByVal anyException As Exception)
        _error = anyException
    End Sub

    Public Sub New(ByVal databaseError As MySqlException, ByVal fieldName As String)
        _error = databaseError
        _fieldName = fieldName
    End Sub
End Class
