''' <summary>
''' Holds the fields of one shared-layout record in a class whose setters each store a value exactly
''' as passed, with no checks or conversion, so the reader may fill them in any order.
''' </summary>
Module RecordHelpers

    ''' <summary>
    ''' The fields of a record whose layout is shared by several small data files, as read by
    ''' SageRecordParser2.ParseGenericRecord.
    ''' </summary>
    Friend NotInheritable Class GenericRecord

        ''' <summary>
        ''' Until its setter runs, each field keeps its type's default: zero for the numeric fields
        ''' and Nothing for the strings.
        ''' </summary>
        Private _status As Short
        Private _reference As String
        Private _secondaryReference As String
        ''' <summary>
        ''' Amount and balance are Decimal, so they keep exact decimal digits. Rate, opening value
        ''' and percentage are Double and hold binary floating-point values.
        ''' </summary>
        Private _amount As Decimal
        Private _department As Short
        Private _rate As Double
        Private _openingValue As Double
        Private _percentage As Double
        Private _category As Short
        Private _name As String
        Private _line1 As String
        Private _line2 As String
        Private _shortCode As String
        Private _balance As Decimal
        Private _method As Short
        Private _tertiaryReference As String
        Private _taxCode As Short
        Private _notes As String
        Private _nominalCode As String

        ''' <summary>
        ''' Stores the value as given. A later call replaces it, and the same holds for every setter
        ''' in this class.
        ''' </summary>
        Friend Sub SetStatus(value As Short)
            _status = value
        End Sub

        Friend Sub SetReference(value As String)
            _reference = value
        End Sub

        Friend Sub SetSecondaryReference(value As String)
            _secondaryReference = value
        End Sub

        Friend Sub SetAmount(value As Decimal)
            _amount = value
        End Sub

        Friend Sub SetDepartment(value As Short)
            _department = value
        End Sub

        Friend Sub SetRate(value As Double)
            _rate = value
        End Sub

        Friend Sub SetOpeningValue(value As Double)
            _openingValue = value
        End Sub

        Friend Sub SetPercentage(value As Double)
            _percentage = value
        End Sub

        Friend Sub SetCategory(value As Short)
            _category = value
        End Sub

        ''' <summary>
        ''' Strings are kept as passed, so a Nothing, empty or untrimmed value stays that way in the
        ''' record.
        ''' </summary>
        Friend Sub SetName(value As String)
            _name = value
        End Sub

        Friend Sub SetLine1(value As String)
            _line1 = value
        End Sub

        Friend Sub SetLine2(value As String)
            _line2 = value
        End Sub

        Friend Sub SetShortCode(value As String)
            _shortCode = value
        End Sub

        Friend Sub SetBalance(value As Decimal)
            _balance = value
        End Sub

        Friend Sub SetMethod(value As Short)
            _method = value
        End Sub

        Friend Sub SetTertiaryReference(value As String)
            _tertiaryReference = value
        End Sub

        Friend Sub SetTaxCode(value As Short)
            _taxCode = value
        End Sub

        Friend Sub SetNotes(value As String)
            _notes = value
        End Sub

        Friend Sub SetNominalCode(value As String)
            _nominalCode = value
        End Sub

    End Class

End Module
