' Builds a country entry from one record: a 30-character name, two-letter code, 100-character VAT
' format text and a 16-bit EU membership value.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildCountry(_data As Byte()) As CountryFunctions.Country

        Return New CountryFunctions.Country With {.COUNTRY_CODE = ReadCp1252String(_data, 31, 2).Trim,
                                                  .COUNTRY_NAME = ReadCp1252String(_data, 0, 30).Trim,
                                                  .EU_MEMBER = ReadInt16(_data, 135),
                                                  .VAT_FORMAT = ReadCp1252String(_data, 34, 100).Trim}

    End Function

End Module
