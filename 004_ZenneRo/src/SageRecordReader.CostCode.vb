' Builds a cost code from one record: a 32-bit id at the start, then an eight-character reference
' and a 60-character description.
Imports Sage50FileLayout

Partial Module SageRecordReader


    Friend Function BuildCostCode(_data As Byte()) As CostCodeFunctions.CostCode

        Return New CostCodeFunctions.CostCode With {.Reference = ReadCp1252String(_data, 4, 8).Trim,
                                                    .Description = ReadCp1252String(_data, 13, 60).Trim,
                                                    .CostCodeID = ReadInt32(_data, 0)}

    End Function

End Module
