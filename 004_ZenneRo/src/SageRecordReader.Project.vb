' Builds a project from one record, reading its references, descriptive texts, dates, cost and
' billing totals and address. A status id at offset 78 is resolved through
' ZenneRo.ProjectStatus.getProjectStatusById into name, reference and posting permission, but only
' when the id is zero or positive.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildProject(data As Byte()) As ProjectFunctions.Project

        Dim _project As New ProjectFunctions.Project

        _project.Reference = ReadCp1252String(data, 4, 12).Trim
        _project.Name = ReadCp1252String(data, 17, 60).Trim
        _project.ProjectID = ReadInt32(data, 0)
        _project.CustomerReference = ReadCp1252String(data, 342, 8).Trim
        _project.Description = ReadCp1252String(data, 86, 255).Trim
        _project.OrderNumber = ReadCp1252String(data, 351, 30).Trim
        _project.StartDate = ReadDate(data, 82)
        _project.EndDate = ReadDate(data, 84)
        ' The cost and billing totals are assigned straight from ReadDouble, with no New Decimal
        ' step.
        _project.ActualCost = ReadDouble(data, 1230)
        _project.CommittedCost = ReadDouble(data, 1258)
        _project.TotalBudget = ReadDouble(data, 1212)
        _project.BilledNet = ReadDouble(data, 1172)
        _project.BilledVAT = ReadDouble(data, 1180)
        _project.Address1 = ReadCp1252String(data, 505, 60).Trim
        _project.Address2 = ReadCp1252String(data, 566, 60).Trim
        _project.Address3 = ReadCp1252String(data, 627, 60).Trim
        _project.Address4 = ReadCp1252String(data, 688, 60).Trim
        _project.Address5 = ReadCp1252String(data, 749, 60).Trim
        _project.Contact = ReadCp1252String(data, 810, 30).Trim

        Dim statusId As Integer = ReadInt32(data, 78)
        ' A negative status id skips the lookup, leaving StatusName, StatusReference and
        ' StatusPostings at their initial values.
        If statusId >= 0 Then
            Dim status As ZenneRo.ProjectStatus = ZenneRo.ProjectStatus.getProjectStatusById(statusId)
            _project.StatusName = status.name
            _project.StatusReference = status.reference
            _project.StatusPostings = status.allowPostings
        End If

        Return _project

    End Function

End Module
