' BORROWED, NOT THE PROJECT'S CODE: a build shim for MySqlConduit.PiCrud and MySqlConduit.CrudError,
' which 006 does not hold yet (its helper is writing them). Only the members DataCacheWriter calls;
' each throws. Delete this file when 006's PiCrud lands.
Namespace Global.MySqlConduit

    Public Class PiCrud
        Public errors As New List(Of CrudError)

        Public Sub New(server As String, port As Integer, database As String)
            Throw New NotImplementedException()
        End Sub

        Public Function executeCudQueries(sql As String, parameters As Object, rows As Object, mutexName As String) As Object
            Throw New NotImplementedException()
        End Function

        Public Function replaceBaseRecordsInPi(records As Object, companyId As Integer) As Object
            Throw New NotImplementedException()
        End Function

        Public Function updateBaseRecordsInPi(records As Object, companyId As Integer) As Object
            Throw New NotImplementedException()
        End Function

        Public Function deleteRecordsFromPIInCacheFormat(firstRecord As Object, codes As Object, companyId As Integer) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class CrudError
        Public ReadOnly Property concatenatedError As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
