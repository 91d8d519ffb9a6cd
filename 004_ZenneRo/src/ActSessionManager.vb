' Holds one shared Act framework session for the program and runs record lookups through it.
' LogOnFromSettings reads the current company's settings and passes them to LogOn. LogOn creates
' the session on first use and logs on only when it is not already logged on. LogOff closes the
' session and clears the shared field. Every metadata and search method reads the shared Session,
' so a logon must have succeeded before any of them is called. The searches return Act company or
' contact lists filtered on one field, either by equality or by a date range that runs from some
' minutes ago to NoEndDate.
Imports Act.Framework

Public NotInheritable Class ActSessionManager

    ''' <summary>
    ''' Shared by every method in the class. It is Nothing until LogOn first runs, and it becomes
    ''' Nothing again after LogOff closes an active logon.
    ''' </summary>
    Friend Shared Session As Act.Framework.ActFramework = Nothing

    ''' <summary>
    ''' Open upper bound for the date-range filters below, so the "since" searches include every
    ''' later date.
    ''' </summary>
    Friend Shared NoEndDate As Date = #1/1/9999#

#Region "Logon"

    Friend Shared Sub LogOnFromSettings()

        Dim logonFromAppSettings As Boolean
        ' Each setting key gets the current company's suffix, so every company keeps its own logon
        ' flag, user, password and database path.
        logonFromAppSettings = AdvantageCommonCode.Settings.getBooleanValue("LoginFromApplicationSettings" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim actUserName = AdvantageCommonCode.Settings.getValue("ActUserName" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim actPassword = AdvantageCommonCode.Settings.getValue("ActPassword" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim actDatabasePath = AdvantageCommonCode.Settings.getValue("ActDatabasePath" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))

        If logonFromAppSettings Then

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Connecting to ACT as logon is set to log on automatically. User: " & actUserName, 63000, 0, 0)

            ' Automatic logon hands the stored credentials straight to LogOn. Any
            ' RecoverableException that LogOn raises reaches the caller unchanged.
            LogOn(actUserName, actPassword, actDatabasePath)
            Return

        End If

        ' With automatic logon off, this method has no other source of credentials. It logs a
        ' warning with event id 63001 and stops the caller with a RecoverableException.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Exiting because login is not set to be automatic. Set application setting LoginFromApplicationSettings to allow automatic login", 63001, 0, 0)
        Throw New AdvantageCommonCode.RecoverableException("Exiting because login is not set to be automatic. Set application setting LoginFromApplicationSettings to allow automatic login")

    End Sub

    Friend Shared Sub LogOn(actUserName As String, actPassword As String, actDatabasePath As String)

        If Session Is Nothing Then
            ' Created lazily, so later LogOn calls reuse the same framework object.
            Session = New Act.Framework.ActFramework
        End If

        Try
            ' An existing logon is kept as it is, so any credentials passed while already logged
            ' on are not used.
            If Not Session.IsLoggedOn Then
                Session.LogOn(actUserName, actPassword, actDatabasePath)
            End If
        Catch ex As Act.Framework.PADObjectException
            ' Only an Act PADObjectException is converted to a RecoverableException carrying its
            ' message. Other exceptions pass through unchanged.
            Throw New AdvantageCommonCode.RecoverableException("ACT Logon Error: " & ex.Message)
        End Try

    End Sub

    Friend Shared Sub LogOff()
        If Session IsNot Nothing Then
            If Session.IsLoggedOn Then
                Session.LogOff()
                Session = Nothing
            End If
        End If
    End Sub

#End Region

#Region "Metadata"

    Friend Shared Function GetColumnName(recordType As Act.Framework.RecordType, fieldName As String) As String

        Dim tableNameForField As String = String.Empty
        ' Scans every field of the record type. If several fields share the name, the last match
        ' wins. A name with no match returns an empty string. A match has the form
        ' TableName:ColumnName.
        For Each f As Act.Framework.Database.FieldDescriptor In Session.Fields.GetFields(recordType)
            If f.Name = fieldName Then
                tableNameForField = f.TableName & ":" & f.ColumnName
            End If
        Next

        Return tableNameForField

    End Function

    ' this will load the value from the ACT field for you
    Friend Shared Function GetFieldValue(actCompany As Act.Framework.MutableEntities.MutableEntity, fieldName As String) As String

        ' Looks the name up among company fields whatever kind of entity is passed in. It then
        ' reads the value through the TableName:ColumnName key and converts it with CStr.
        Dim tableNameAndColumnName As String = GetColumnName(Act.Framework.RecordType.Company, fieldName)

        Return CStr(actCompany.Fields.Item(tableNameAndColumnName, True))

    End Function

#End Region

#Region "Load Companies"

    ''' <summary>
    ''' Load Companies by the account number.
    ''' There should only be one company for this account number 
    ''' </summary>
    Friend Shared Function FindCompaniesByValue(accountNumber As String, actCustomerTypeDescriptorForSearch As String) As Act.Framework.Companies.CompanyList

        Dim companyFieldDescriptor As Act.Framework.Companies.CompanyFieldDescriptor = Session.Companies.GetCompanyFieldDescriptor(actCustomerTypeDescriptorForSearch, Act.Framework.MutableEntities.FieldNameType.Descriptor)
        Dim filterCriteria(0) As Act.Framework.IFilterCriteria
        ' Holds a single equality criterion on the field named by the descriptor text, so every
        ' company whose field equals accountNumber is returned, not just one.
        filterCriteria(0) = New Act.Framework.ComparisonFilterCriteria(companyFieldDescriptor, ComparisonFilterCriteria.Operation.EqualTo, accountNumber)

        Return Session.Companies.GetCompanies(Nothing, filterCriteria)

    End Function

    Friend Shared Function FindCompaniesModifiedSince(minutesOffset As Integer) As Act.Framework.Companies.CompanyList

        Dim companyFieldDescriptor As Act.Framework.Companies.CompanyFieldDescriptor = Session.Companies.GetCompanyFieldDescriptor("Modify Date", Act.Framework.MutableEntities.FieldNameType.Descriptor)
        Dim filterCriteria(0) As Act.Framework.IFilterCriteria
        ' The range starts minutesOffset minutes before now. At 10:00 with an offset of 30 it
        ' starts at 09:30 and runs to NoEndDate. An offset of 0 starts the range at the current
        ' time.
        filterCriteria(0) = New Act.Framework.DateFilterCriteria(companyFieldDescriptor, Now.AddMinutes(-minutesOffset), NoEndDate)

        Return Session.Companies.GetCompanies(Nothing, filterCriteria)

    End Function

    Friend Shared Function FindCompaniesCreatedSince(minutesOffset As Integer) As Act.Framework.Companies.CompanyList

        Dim companyFieldDescriptor As Act.Framework.Companies.CompanyFieldDescriptor = Session.Companies.GetCompanyFieldDescriptor("Create Date", Act.Framework.MutableEntities.FieldNameType.Descriptor)
        Dim filterCriteria(0) As Act.Framework.IFilterCriteria
        filterCriteria(0) = New Act.Framework.DateFilterCriteria(companyFieldDescriptor, Now.AddMinutes(-minutesOffset), NoEndDate)

        Return Session.Companies.GetCompanies(Nothing, filterCriteria)

    End Function

#End Region

#Region "Load Contacts"

    Friend Shared Function FindContactsModifiedSince(minutesOffset As Integer) As Act.Framework.Contacts.ContactList

        Dim contactFieldDescriptor As Act.Framework.Contacts.ContactFieldDescriptor = Session.Contacts.GetContactFieldDescriptor("Modify Date", Act.Framework.MutableEntities.FieldNameType.Descriptor)
        Dim filterCriteria(0) As Act.Framework.IFilterCriteria
        filterCriteria(0) = New Act.Framework.DateFilterCriteria(contactFieldDescriptor, Now.AddMinutes(-minutesOffset), NoEndDate)

        Return Session.Contacts.GetContacts(Nothing, filterCriteria)

    End Function

    Friend Shared Function FindContactsCreatedSince(minutesOffset As Integer) As Act.Framework.Contacts.ContactList

        Dim contactFieldDescriptor As Act.Framework.Contacts.ContactFieldDescriptor = Session.Contacts.GetContactFieldDescriptor("Create Date", Act.Framework.MutableEntities.FieldNameType.Descriptor)
        Dim filterCriteria(0) As Act.Framework.IFilterCriteria
        filterCriteria(0) = New Act.Framework.DateFilterCriteria(contactFieldDescriptor, Now.AddMinutes(-minutesOffset), NoEndDate)

        Return Session.Contacts.GetContacts(Nothing, filterCriteria)

    End Function

    ''' <summary>
    ''' Get Contacts for a single company
    ''' </summary>
    Friend Shared Function GetCompanyContacts(c As Act.Framework.Companies.Company) As Act.Framework.Contacts.ContactList

        ' Follows the company's own links and does not touch the shared Session.
        Return c.GetLinkedContacts(Nothing)

    End Function

    Friend Shared Function GetContactCompany(c As Act.Framework.Contacts.Contact) As Act.Framework.Companies.CompanyList

        Return c.GetLinkedCompany()

    End Function

#End Region

End Class
