Imports Act.Framework
Imports Act.Framework.Database
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities
Imports AdvantageCommonCode

''' <summary>
''' Framework is shared, so the whole process uses one session. LogOn creates it when first needed
''' and LogOff discards it. Every lookup below dereferences Framework, so it throws
''' NullReferenceException if LogOn has not run first.
''' </summary>
Public NotInheritable Class ActSession
    Friend Shared Framework As ActFramework = Nothing
    ''' <summary>
    ''' This is the open upper bound for the date filters, so any record stamped after the start
    ''' time matches.
    ''' </summary>
    Friend Shared MaxDate As DateTime = New DateTime(9999, 1, 1)

    ''' <summary>
    ''' Logon to the database
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub LogOnFromSettings()
        ' Each key is a resource name plus the company suffix, so every company keeps its own
        ' credentials and company code.
        Dim useDatabaseCredentials As Boolean = Settings.getBooleanValue(ResourceStrings.GetString(-96006796) _
                                                                           & CompanySettings.BuildSettingsSuffix(AppState.Instance.GetCompanyId()))

        Dim databaseUsername As String = Settings.getValue(ResourceStrings.GetString(-96006807) _
                                                             & CompanySettings.BuildSettingsSuffix(AppState.Instance.GetCompanyId()))

        Dim databasePassword As String = Settings.getValue(ResourceStrings.GetString(-96006817) _
                                                             & CompanySettings.BuildSettingsSuffix(AppState.Instance.GetCompanyId()))

        Dim companyCode As String = Settings.getValue(ResourceStrings.GetString(-96006835) _
                                                        & CompanySettings.BuildSettingsSuffix(AppState.Instance.GetCompanyId()))

        ' The information log includes the username and company code but not the password. When
        ' database credentials are switched off, a warning is logged and no logon is attempted.
        If useDatabaseCredentials Then
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Information, ResourceStrings.GetString(-96006849) _
                      & databaseUsername & ResourceStrings.GetString(-96006905) & companyCode & ResourceStrings.GetString(-96006657),
                      63000, 0, 0)

            LogOn(databaseUsername, databasePassword, companyCode)
        Else
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Warning, ResourceStrings.GetString(-96006681), 63001, 0, 0)

            Throw New RecoverableException(ResourceStrings.GetString(-96006681))
        End If
    End Sub

    Friend Shared Sub LogOn(ByVal databaseUsername As String, ByVal databasePassword As String, ByVal companyCode As String)
        ' If a session is already logged on, the call does nothing, even when different
        ' credentials are passed.
        If Framework Is Nothing Then Framework = New ActFramework
        Try
            If Not Framework.IsLoggedOn Then Framework.LogOn(databaseUsername, databasePassword, companyCode)
        Catch pException As Act.Framework.PADObjectException
            Throw New RecoverableException(ResourceStrings.GetString(-96006739) _
                                               & pException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Close connection to database
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub LogOff()
        ' Framework is cleared only after a real logoff. An instance that was created but is not
        ' logged on is kept and reused by LogOn.
        If Not Framework Is Nothing AndAlso Framework.IsLoggedOn Then
            Framework.LogOff()
            Framework = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Get the fully qualified fieldname for a Named field on a Contact record
    ''' </summary>
    ''' <param name="UserDefinedFieldName">The name of the field</param>
    ''' <returns>The table name and column name of the field</returns>
    ''' <remarks>Will return string.Empty if Named field is not there</remarks>
    Friend Shared Function GetColumnName(ByVal RecordType As RecordType, ByVal UserDefinedFieldName As String) As String
        Dim ReturnValue As String = String.Empty
        ' If no field matches, String.Empty is returned. The loop does not stop at the first
        ' match, so when several fields share the name the last one wins.
        Dim UDFs As FieldDescriptorCollection = Framework.Fields.GetFields(RecordType)
        For Each UDF As Database.FieldDescriptor In UDFs
            If UDF.Name = UserDefinedFieldName Then ReturnValue = UDF.TableName & ResourceStrings.GetString(-96007116) & UDF.ColumnName
        Next
        Return ReturnValue
    End Function

    Friend Shared Function GetEntityFieldValue(ByVal MutableEntity As MutableEntity, ByVal UserDefinedFieldName As String) As String
        Dim FieldName As String = GetColumnName(Act.Framework.RecordType.Contact, UserDefinedFieldName)
        Return CType(MutableEntity.Fields(FieldName, True), String)
    End Function

    ''' <summary>
    ''' Retrieve Companies matching the reference
    ''' </summary>
    ''' <param name="companyReference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function FindCompanies(ByVal companyReference As String, ByVal database As String) As CompanyList
        ' This is an exact-match filter on one column, so it may return several companies or none.
        Dim companyFieldDescriptor As CompanyFieldDescriptor = Framework.Companies.GetCompanyFieldDescriptor(ResourceStrings.GetString(-96007108) _
            , FieldNameType.ColumnName)
        Dim filter(0) As IFilterCriteria
        filter(0) = New ComparisonFilterCriteria(companyFieldDescriptor, ComparisonFilterCriteria.Operation.Equals,
                                                 companyReference)

        Return Framework.Companies.GetCompanies(Nothing, filter)
    End Function

    ''' <summary>
    ''' Get the list of companies added to the database in the last X minutes
    ''' </summary>
    ''' <param name="minutes">number of minutes</param>
    ''' <returns>List of companies; this can be populated after midnight - you need to factor this in when you use 
    ''' it </returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRecentCompanies(ByVal minutes As Integer) As CompanyList
        'Return company added to database in last X minutes
        Dim CreateDateTimeField As Act.Framework.Companies.CompanyFieldDescriptor = Framework.Companies.GetCompanyFieldDescriptor(ResourceStrings.GetString(-96007149) _
                                                                        ,
                                                                        FieldNameType.ColumnName)
        Dim filter(0) As IFilterCriteria
        filter(0) =
            New DateFilterCriteria(CreateDateTimeField, Now.AddMinutes(-minutes), MaxDate)
        Return Framework.Companies.GetCompanies(Nothing, filter)
    End Function

    ''' <summary>
    ''' Get the list of companies modified in the database in the last X minutes
    ''' </summary>
    ''' <param name="minutes">number of minutes</param>
    ''' <returns>List of companies; this can be populated after midnight - you need to factor this in when you use 
    ''' it </returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRecentlyModifiedCompanies(ByVal minutes As Integer) As CompanyList
        'Return company modified in database in last X minutes
        Dim UpdateDateTimeField As Act.Framework.Companies.CompanyFieldDescriptor = Framework.Companies.GetCompanyFieldDescriptor(ResourceStrings.GetString(-96006928) _
                                                                          ,
                                                                          FieldNameType.ColumnName)
        Dim filter(0) As IFilterCriteria
        filter(0) =
            New DateFilterCriteria(UpdateDateTimeField, Now.AddMinutes(-minutes), MaxDate)
        Return Framework.Companies.GetCompanies(Nothing, filter)
    End Function

    Friend Shared Function GetRecentContacts(ByVal minutes As Integer) As ContactList
        'Return contact record added to database in last X minutes
        Dim CreateDateTimeField As Act.Framework.Contacts.ContactFieldDescriptor = Framework.Contacts.GetContactFieldDescriptor(ResourceStrings.GetString(-96006933) _
                                                                       ,
                                                                       FieldNameType.ColumnName)
        Dim filter(0) As IFilterCriteria
        filter(0) =
            New DateFilterCriteria(CreateDateTimeField, Now.AddMinutes(-minutes), MaxDate)
        Return Framework.Contacts.GetContacts(Nothing, filter)
    End Function

    Friend Shared Function GetRecentlyModifiedContacts(ByVal minutes As Integer) As ContactList
        'Return contact record modified in database in last X minutes
        Dim UpdateDateTimeField As Act.Framework.Contacts.ContactFieldDescriptor = Framework.Contacts.GetContactFieldDescriptor(ResourceStrings.GetString(-96006968) _
                                                                       ,
                                                                       FieldNameType.ColumnName)
        Dim filter(0) As IFilterCriteria
        filter(0) =
            New DateFilterCriteria(UpdateDateTimeField, Now.AddMinutes(-minutes), MaxDate)
        Return Framework.Contacts.GetContacts(Nothing, filter)
    End Function

    ''' <summary>
    ''' Get the list of contact records linked to a company record
    ''' </summary>
    ''' <param name="company">The company record to use to get linked contacts</param>
    ''' <returns>List of contact records</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetCompanyContacts(ByVal company As Act.Framework.Companies.Company) As ContactList
        Return company.GetLinkedContacts(Nothing)
    End Function

    ''' <summary>
    ''' Get the list of company records a contact is linked to
    ''' </summary>
    ''' <param name="contact">The contact to use to get linked companies</param>
    ''' <returns>List of company records (there will be only be one)</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetContactCompany(ByVal contact As Contact) As CompanyList
        Return contact.GetLinkedCompany()
    End Function

End Class
