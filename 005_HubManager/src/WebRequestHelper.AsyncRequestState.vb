Partial Friend Module WebRequestHelper

    Partial Public Class AsyncRequestState

        ''' <summary>
        ''' The whole body has been read: it becomes the result that sendHTTPPost returns.
        ''' </summary>
        Public Sub CompleteResponse()
            ResultText = ResponseBuilder.ToString()
        End Sub

    End Class

End Module
