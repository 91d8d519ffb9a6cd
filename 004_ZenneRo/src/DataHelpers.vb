' Shared conversion and text helpers: a deep copy made by serialization, decimal rounding and
' formatting driven by the setup-data decimal places and format strings, list joining, splitting
' and cutting text at a separator, truncation, and reading a typed value from a data record. The
' functions do not depend on each other, except that JoinList delegates to JoinWithSeparator and
' SplitAtFirstColon calls itself to skip leading separators.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text

Public Module DataHelpers

    ''' <summary>
    ''' Copies the object graph by serializing it into memory with BinaryFormatter and reading it
    ''' back. The stream must be rewound first, or Deserialize would find nothing left to read. A
    ''' Nothing source returns Nothing, and a top-level type not marked serializable raises
    ''' ArgumentException before any work.
    ''' </summary>
    Public Function DeepClone(Of T)(ByVal source As T) As T

        Dim Result As T
        Result = Nothing
        If source IsNot Nothing Then
            If Not source.GetType().IsSerializable Then
                Throw New ArgumentException(StringTable.GetString(-54403914), StringTable.GetString(-54403955))
            End If
            If Not Object.ReferenceEquals(source, Nothing) Then
                Dim Formatter As New BinaryFormatter()
                Dim Buffer As New MemoryStream()
                Using Buffer
                    Formatter.Serialize(Buffer, source)
                    Buffer.Seek(0, SeekOrigin.Begin)
                    Result = CType(Formatter.Deserialize(Buffer), T)
                End Using
            End If
        End If
        Return Result

    End Function

    Friend Function RoundToCents(ByVal value As Decimal) As Decimal
        ' Rounds twice, to four places and then to two, both away from zero. For 2.34495 the first
        ' step gives 2.3450 and the second 2.35, whereas a single rounding to two places would
        ' give 2.34.
        Return Math.Round(Math.Round(value, 4, MidpointRounding.AwayFromZero), 2, MidpointRounding.AwayFromZero)
    End Function

    Friend Function JoinList(Of T)(ByVal items As List(Of T)) As String
        Return JoinWithSeparator(Of T)(items, StringTable.GetString(-54322193))
    End Function

    Friend Function JoinWithSeparator(Of T)(ByVal items As List(Of T), ByVal separator As String) As String

        Dim Builder As New StringBuilder()
        Dim IsFirst As Boolean = True
        ' The separator goes only between items, so an empty list gives an empty string and one
        ' item gives just its text. Every element must be non-null for its ToString call.
        For Each Item As T In items
            If IsFirst Then
                IsFirst = False
            Else
                Builder.Append(separator)
            End If
            Builder.Append(Item.ToString())
        Next
        Return Builder.ToString()

    End Function

    Friend Function RoundQuantity(ByVal value As Decimal) As Decimal
        Return Math.Round(value, ZenneRo.SetupDataFunctions.SetupData.getQuantityDecimalPlaces(), MidpointRounding.AwayFromZero)
    End Function

    Friend Function QuantityFromDouble(ByVal value As Double) As Decimal
        Return CDec(Math.Round(value, ZenneRo.SetupDataFunctions.SetupData.getQuantityDecimalPlaces(), MidpointRounding.AwayFromZero))
    End Function

    Friend Function RoundUnitPrice(ByVal value As Decimal) As Decimal
        Return Math.Round(value, ZenneRo.SetupDataFunctions.SetupData.getUnitPriceDecimalPlaces(), MidpointRounding.AwayFromZero)
    End Function

    Friend Function UnitPriceFromDouble(ByVal value As Double) As Decimal
        Return CDec(Math.Round(value, ZenneRo.SetupDataFunctions.SetupData.getUnitPriceDecimalPlaces(), MidpointRounding.AwayFromZero))
    End Function

    Friend Function FormatQuantity(ByVal value As Decimal) As Decimal
        ' Round-trips through text: the value is formatted with the configured quantity format and
        ' parsed back with CDec under the current culture.
        Return CDec(Format(value, ZenneRo.SetupDataFunctions.SetupData.getQuantityFormat()))
    End Function

    Public Function SplitAtFirstColon(ByVal text As String) As String()

        ' Always returns two elements. Empty or Nothing input gives two empty strings, and text
        ' without the separator gives the text plus an empty string. Otherwise it gives the parts
        ' before and after the first separator, and a separator at position 0 drops one character
        ' and recurses, so leading separators are skipped.
        Dim Parts As String() = New String() {String.Empty, String.Empty}
        If Not String.IsNullOrEmpty(text) Then
            Dim Position As Integer = text.IndexOf(StringTable.GetString(-54301985))
            If Position = -1 Then
                Parts = New String() {text, String.Empty}
            ElseIf Position = 0 Then
                Parts = SplitAtFirstColon(text.Substring(1))
            Else
                Dim Head As String = text.Substring(0, Position)
                Dim Tail As String = text.Substring(Position + 1)
                Parts = New String() {Head, Tail}
            End If
        End If
        Return Parts

    End Function

    Public Function FormatUnitPrice(ByVal value As Decimal) As Decimal
        Return CDec(Format(value, ZenneRo.SetupDataFunctions.SetupData.getUnitPriceFormat()))
    End Function

    Friend Function TruncateText(ByVal text As String, ByVal maxLength As Integer) As Object

        Dim Result As Object
        If String.IsNullOrEmpty(text) Then
            Result = String.Empty
        ElseIf text.Length <= maxLength Then
            Result = text
        Else
            Result = text.Substring(0, maxLength)
        End If
        Return Result

    End Function

    Friend Function ReadValue(ByVal record As IDataRecord, ByVal index As Integer) As Object

        Dim Value As Object = New Object()
        Dim FieldType As Type = record.GetFieldType(index)
        If record.IsDBNull(index) Then
            ' A DBNull field is converted from Nothing rather than from DBNull.Value, so callers
            ' never receive DBNull.
            Value = CTypeDynamic(Nothing, FieldType)
        Else
            Value = CTypeDynamic(record.GetValue(index), FieldType)
        End If
        Return Value

    End Function

    Friend Function CutAtSeparator(ByVal text As String, ByVal separator As String, ByVal dropSeparator As Boolean) As String

        Dim Result As String = Nothing
        If text Is Nothing OrElse Not text.Contains(separator) Then
            Result = text
        Else
            ' Split gets the separator's characters and a count of 2, so only the first occurrence
            ' splits and the text before it is discarded. For "a-b-c" with "-", dropping gives
            ' "b-c" and keeping gives "-b-c".
            Dim Parts As String() = text.Split(separator.ToCharArray(), 2)
            If dropSeparator Then
                Result = Parts(1)
            Else
                Result = separator & Parts(1)
            End If
        End If
        Return Result

    End Function

End Module
