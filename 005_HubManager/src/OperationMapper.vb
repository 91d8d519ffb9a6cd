' Maps operation identifiers to operation kinds, and operation kinds to display labels taken from
' ResourceStrings. A kind returned by MapOperationType can be passed to GetOperationLabel, so a
' caller can turn an OperationId straight into a label.
Imports AdvantageCommonCode.Licencing

Partial Module OperationMapper

    Friend Function GetOperationLabel(ByVal kind As OperationKind) As String
        Dim label As String
        Select Case kind
            Case OperationKind.Synchronise
                label = ResourceStrings.GetString(-96029858)
            Case OperationKind.ContactTagging
                label = ResourceStrings.GetString(-96029880)
            Case OperationKind.CompanyTagging
                label = ResourceStrings.GetString(-96029897)
            Case OperationKind.TimeEntry
                label = ResourceStrings.GetString(-96029915)
            Case OperationKind.Invoicing
                label = ResourceStrings.GetString(-96029932)
            Case OperationKind.Unknown
                label = ResourceStrings.GetString(-96029950)
            Case OperationKind.Emailing
                label = ResourceStrings.GetString(-96029937)
            Case OperationKind.Reporting
                label = ResourceStrings.GetString(-96029700)
            Case OperationKind.Import
                label = ResourceStrings.GetString(-96029717)
            Case OperationKind.Export
                label = ResourceStrings.GetString(-96029735)
            Case OperationKind.Settings
                label = ResourceStrings.GetString(-96029752)
            Case OperationKind.Licensing
                label = ResourceStrings.GetString(-96029769)
            Case OperationKind.Backup
                label = ResourceStrings.GetString(-96029788)
            Case OperationKind.Maintenance
                label = ResourceStrings.GetString(-96029807)
            ' Any kind not listed, such as an integer cast to OperationKind outside the named
            ' values, gets the same resource string as OperationKind.Unknown, so label is always
            ' assigned before it is returned.
            Case Else
                label = ResourceStrings.GetString(-96029950)
        End Select
        Return label
    End Function

    Friend Function MapOperationType(ByVal operation As OperationId) As OperationKind
        Dim kind As OperationKind
        ' Only the OperationId equal to 23 maps to Synchronise; every other id, including values
        ' outside the enumeration, becomes Unknown, and GetOperationLabel then gives it the
        ' Unknown label.
        If operation = CType(23, OperationId) Then
            kind = OperationKind.Synchronise
        Else
            kind = OperationKind.Unknown
        End If
        Return kind
    End Function
End Module
