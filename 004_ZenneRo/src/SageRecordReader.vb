' Holds the module-wide RecordBaseOffset used by the customer and supplier builders, and builds
' addresses of several kinds from one address record. BuildSageAddress reads the fields every
' address type shares, then adds the linked account reference, tax code and VAT number only for
' customer and supplier addresses, and marks the result fully loaded.
Imports Sage50FileLayout

Partial Module SageRecordReader

    ''' <summary>
    ''' Computed once, when the module is first used, from
    ''' Sage50FileLayout.GetVersionSizeAdjust(26); every read written as RecordBaseOffset + n shifts
    ''' with it.
    ''' </summary>
    Friend RecordBaseOffset As Integer = Sage50FileLayout.GetVersionSizeAdjust(26)


    Friend Function BuildSageAddress(_sageAddressType As AddressFunctions.SageAddressTypes, _data As Byte()) As AddressFunctions.SageAddress

        Dim _sageAddress As New AddressFunctions.SageAddress

        _sageAddress.sageAddressType = _sageAddressType

        _sageAddress.addressKey = ReadCp1252String(_data, 0, 12).Trim
        _sageAddress.addressLine1 = ReadCp1252String(_data, 152, 60).Trim
        _sageAddress.addressLine2 = ReadCp1252String(_data, 213, 60).Trim
        _sageAddress.addressLine3 = ReadCp1252String(_data, 274, 60).Trim
        _sageAddress.addressLine4 = ReadCp1252String(_data, 335, 60).Trim
        _sageAddress.addressLine5 = ReadCp1252String(_data, 396, 60).Trim
        _sageAddress.addressNumber = ReadInt32(_data, 13)
        _sageAddress.addressType = _data(832)
        _sageAddress.contact = ReadCp1252String(_data, 519, 30).Trim
        _sageAddress.country = ReadCp1252String(_data, 808, 2).Trim
        _sageAddress.description = ReadCp1252String(_data, 82, 30).Trim
        _sageAddress.email = ReadCp1252String(_data, 550, 255).Trim
        _sageAddress.fax = ReadCp1252String(_data, 488, 30).Trim
        _sageAddress.name = ReadCp1252String(_data, 21, 60).Trim
        _sageAddress.notes = ReadCp1252String(_data, 864, 200).Trim
        _sageAddress.role = ReadCp1252String(_data, 833, 30).Trim
        _sageAddress.telephone = ReadCp1252String(_data, 457, 30).Trim
        _sageAddress.telephone2 = ReadCp1252String(_data, 1065, 30).Trim

        ' Customer and supplier addresses read the same bytes, 143 for the account reference, 806
        ' for the tax code number and 811 for the VAT number, differing only in whether the
        ' reference goes to customer or supplier; COMPANY and any other type add nothing.
        Select Case _sageAddress.sageAddressType
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                _sageAddress.customer = ReadCp1252String(_data, 143, 8).Trim
                _sageAddress.taxCodeNumber = _data(806)
                ' The description is looked up by number through
                ' TaxFunctions.TaxCode.getTaxCodeFromList; in this module, LoadTaxCodes is what
                ' passes that class its list, via setTaxCodes.
                _sageAddress.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(_sageAddress.taxCodeNumber).DESCRIPTION
                _sageAddress.vatNumber = ReadCp1252String(_data, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                _sageAddress.supplier = ReadCp1252String(_data, 143, 8).Trim
                _sageAddress.taxCodeNumber = _data(806)
                _sageAddress.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(_sageAddress.taxCodeNumber).DESCRIPTION
                _sageAddress.vatNumber = ReadCp1252String(_data, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.COMPANY
        End Select

        _sageAddress.fullyLoaded = True

        Return _sageAddress


    End Function

End Module
