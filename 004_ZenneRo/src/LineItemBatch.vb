' Holds one batch of line items together with a loaded flag, a line count and a batch id, each
' behind a get and set pair.
Imports ZenneRo.LineItemFunctions

Friend NotInheritable Class LineItemBatch

    Private _isLoaded As Boolean
    Private _lineCount As Integer
    Private _batchId As Short
    Private _lineItems As List(Of LineItem)

    ''' <summary>
    ''' Starts unloaded with count 0, id 0 and an empty list, so GetLineItems returns a list unless
    ''' SetLineItems is later given Nothing.
    ''' </summary>
    Public Sub New()
        SetIsLoaded(False)
        SetLineCount(0)
        SetBatchId(0)
        SetLineItems(New List(Of LineItem)())
    End Sub

    Public Function GetIsLoaded() As Boolean
        Return _isLoaded
    End Function

    Public Sub SetIsLoaded(ByVal value As Boolean)
        _isLoaded = value
    End Sub

    Public Function GetLineCount() As Integer
        Return _lineCount
    End Function

    Public Sub SetLineCount(ByVal value As Integer)
        _lineCount = value
    End Sub

    Public Function GetBatchId() As Short
        Return _batchId
    End Function

    Public Sub SetBatchId(ByVal value As Short)
        _batchId = value
    End Sub

    ''' <summary>
    ''' Returns the stored list itself, so changes made by callers show up in the batch. The class
    ''' does not keep the line count in step with this list.
    ''' </summary>
    Public Function GetLineItems() As List(Of LineItem)
        Return _lineItems
    End Function

    Public Sub SetLineItems(ByVal value As List(Of LineItem))
        _lineItems = value
    End Sub

End Class
