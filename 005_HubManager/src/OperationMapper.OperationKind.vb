Partial Module OperationMapper

    ''' <summary>
    ''' Values count from 0 in the declared order: Synchronise is 0, Unknown is 5 and Maintenance is
    ''' 13.
    ''' </summary>
    Friend Enum OperationKind
        Synchronise
        ContactTagging
        CompanyTagging
        TimeEntry
        Invoicing
        Unknown
        Emailing
        Reporting
        Import
        Export
        Settings
        Licensing
        Backup
        Maintenance
    End Enum

End Module
