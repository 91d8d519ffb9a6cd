''' <summary>
''' Groups two small types used with the data-file classes. The members of ExtendedRecord shown here
''' read and write only its record position, which serves as both its key and its record number and
''' is 0 after construction. StringListHolder keeps a list of cache table names and, when processed,
''' passes each name to DataCacheRefresher.HandleFileChanged in list order.
''' </summary>
Public Module ExtendedRecordContainer

    Partial Public NotInheritable Class ExtendedRecord
        Inherits SageDataObject

        Private m_text1 As String
        Private m_text2 As String
        Private m_text3 As String
        Private m_text4 As String
        Private m_text5 As String
        Private m_text6 As String
        Private m_amount As Decimal
        Private m_date1 As DateTime
        Private m_text7 As String
        Private m_short1 As Short
        Private m_number1 As Integer
        Private m_number2 As Integer
        Private m_date2 As DateTime
        Private m_short2 As Short
        Private m_short3 As Short
        Private m_short4 As Short
        Private m_short5 As Short
        Private m_text8 As String
        Private m_text9 As String
        Private m_text10 As String
        Private m_number3 As Integer
        Private m_text11 As String
        Private m_byteValue As Byte
        Private m_date3 As DateTime
        Private m_number4 As Integer
        Private m_short6 As Short
        Private m_short7 As Short
        Private m_text12 As String
        Private m_text13 As String
        Private m_number5 As Integer
        Private m_recordPosition As UInteger

        Public Sub New()
            SetRecordPosition(0UI)
        End Sub

        Public Overrides Function toCode() As String
            ' The UInteger key becomes plain digits; for example, position 42 gives "42".
            Return CStr(GetKey())
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            ' CInt throws OverflowException for positions above Integer.MaxValue, such as
            ' 3000000000.
            Return CInt(GetRecordPosition())
        End Function

        Friend Sub SetRecordPosition(value As UInteger)
            m_recordPosition = value
        End Sub

        Friend Function GetRecordPosition() As UInteger
            Return m_recordPosition
        End Function

        ''' <summary>
        ''' The record is known by its place in its data file.
        ''' </summary>
        Friend Function GetKey() As UInteger
            Return m_recordPosition
        End Function
    End Class

    Friend NotInheritable Class StringListHolder
        Private m_items As List(Of String) = Nothing

        Friend Sub New(ByVal items As List(Of String))
            ' The list is kept by reference, so entries the caller adds or removes later are seen
            ' by Process.
            m_items = items
        End Sub

        ''' <summary>
        ''' Each entry names a cache table, which is queued to be read again from its data file.
        ''' </summary>
        Friend Sub Process()
            ' A Nothing list makes For Each throw NullReferenceException, and an empty list does
            ' nothing.
            For Each tableName As String In m_items
                DataCacheRefresher.HandleFileChanged(tableName)
            Next
        End Sub
    End Class

End Module
