' Builds a department from one record, with a 60-character name at byte 4 and an eight-character
' reference at 65 that is also copied into new_DEPT_REF.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildDepartment(_data As Byte()) As DepartmentFunctions.DepartmentCode

        Dim dept As New DepartmentFunctions.DepartmentCode With {.NAME = ReadCp1252String(_data, 4, 60).Trim,
                                                                 .DEPT_REF = ReadCp1252String(_data, 65, 8).Trim}

        dept.new_DEPT_REF = dept.DEPT_REF

        Return dept

    End Function

End Module
