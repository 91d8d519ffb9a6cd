''' <summary>
''' Provides three RecordLicenceUsage overloads, but each body is empty, so no call records
''' anything.
''' </summary>
Public NotInheritable Class LicenceUsageLog

    Friend Shared Sub RecordLicenceUsage(userName As String, userId As Integer, moduleId As Integer, details As String)
    End Sub

    Friend Shared Sub RecordLicenceUsage(moduleId As Integer)
    End Sub

    Friend Shared Sub RecordLicenceUsage(user As AdvantageCommonCode.Licencing.User, moduleId As Integer)
    End Sub

End Class
