' Caches company, customer and supplier addresses in shared per-type stores and builds them in one
' of two ways: from the accounts session's late-bound record objects, or by reading raw data-file
' records and handing the bytes to a parser chosen by product code. getAddresses and
' getAddressAccounts load a type on demand through loadAddresses, and both load paths end in
' setAddresses, which swaps in the new list, rebuilds the per-account index and marks the type
' loaded. addAddressesForAccount patches one account's entries into the stores without a full
' reload. create writes one instance back through the session, first filling a blank country, VAT
' number or tax code from the owning account.
Imports AdvantageCommonCode

Module AddressFunctions
    <Serializable()>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, [Exclude]:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SageAddress
        Inherits SageDataObject

        ''' <summary>
        ''' Per-type data file names returned by getDataFileNameForAddressType for batch loads;
        ''' loadAddressesByDirectFileAccess reads the same string table entries for its file names.
        ''' </summary>
        Friend Shared DATA_FILE_NAME_COMPANY As String = StringTable.GetString(-54303671)
        Friend Shared DATA_FILE_NAME_CUSTOMER As String = StringTable.GetString(-54303559)
        Friend Shared DATA_FILE_NAME_SUPPLIER As String = StringTable.GetString(-54303575)

        ''' <summary>
        ''' Per-type loaded flags, set True only at the end of setAddresses and False by resetList;
        ''' created lazily by either resetList or isAddressListLoaded.
        ''' </summary>
        Private Shared addressListLoaded As Dictionary(Of SageAddressTypes, Boolean) = Nothing
        ''' <summary>
        ''' Flat list per type. getAddresses with no filter returns this very instance, and
        ''' resetList clears it in place, so a list a caller received earlier is emptied by a later
        ''' reload.
        ''' </summary>
        Private Shared addresses As Dictionary(Of SageAddressTypes, List(Of SageAddress)) = Nothing
        ''' <summary>
        ''' Index from account key to that account's addresses, holding the same objects as the flat
        ''' list; every company address sits under one fixed key.
        ''' </summary>
        Private Shared addressDictionary As Dictionary(Of SageAddressTypes, Dictionary(Of String, List(Of SageAddress))) = Nothing

        ''' <summary>
        ''' Taken by areAddressesLoadedForAccount, addAddressesForAccount and setAddresses around
        ''' their work on the stores.
        ''' </summary>
        Private Shared addressesLock As New Object

        ''' <summary>
        ''' Passed unchanged to LoadBatch by loadBatchFromSageFile for every address type.
        ''' </summary>
        Friend Shared Property INDEX_FILE_NAME As String = Nothing
        Friend Shared Property INDEX_FILE_TYPE As Integer = -1
        ''' <summary>
        ''' Per-type data file type codes reach LoadBatch through getDataFileTypeForAddressType; as
        ''' Friend properties they can be changed before a batch load.
        ''' </summary>
        Friend Shared Property DATA_FILE_TYPE_COMPANY As Integer = 13
        Friend Shared Property DATA_FILE_TYPE_CUSTOMER As Integer = 65
        Friend Shared Property DATA_FILE_TYPE_SUPPLIER As Integer = 60

        ''' <summary>
        ''' Every call throws NotImplementedException, so base-class code that asks an address for
        ''' its record number fails.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Throw New System.NotImplementedException(StringTable.GetString(-54304218))
        End Function

        ''' <summary>
        ''' Leaves every property at its default, with fullyLoaded False and addressKey Nothing;
        ''' create reads whatever properties the caller sets afterwards.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' addressObject is late-bound, so each member is resolved at run time and a missing member
        ''' fails only then; country is read as country.name, so the record's country object must
        ''' not be Nothing.
        ''' </summary>
        Public Sub New(_sageAddressType As SageAddressTypes, addressObject As Object)
            Me.sageAddressType = _sageAddressType
            addressLine1 = addressObject.addressLine1
            addressLine2 = addressObject.addressLine2
            addressLine3 = addressObject.addressLine3
            addressLine4 = addressObject.addressLine4
            addressLine5 = addressObject.addressLine5
            addressNumber = addressObject.addressNumber
            addressType = addressObject.addressType
            contact = addressObject.contact
            country = addressObject.country.name
            description = addressObject.description
            email = addressObject.email
            fax = addressObject.fax
            name = addressObject.name
            notes = addressObject.notes
            role = addressObject.role
            telephone = addressObject.telephone
            telephone2 = addressObject.telephone2

            ' Right(padding & number, 4) keeps only the last four characters, so 12345 becomes
            ' 2345. Left(reference & suffix, 8) keeps the first eight, so "ABCDEFGHIJ" becomes
            ' "ABCDEFGH". Customer and supplier keys join both parts, and company keys use a fixed
            ' prefix instead of a reference. Only customer and supplier records supply tax code
            ' name and VAT number, and taxCodeNumber is never set here.
            Select Case Me.sageAddressType
                Case SageAddressTypes.COMPANY
                    addressKey = StringTable.GetString(-54303851) & Right(StringTable.GetString(-54303870) & addressObject.addressNumber, 4)
                Case SageAddressTypes.CUSTOMER
                    customer = addressObject.parent.reference
                    taxCodeName = addressObject.vatCode.name
                    vatNumber = addressObject.vatNumber
                    addressKey = Left(customer & StringTable.GetString(-54304197), 8) & Right(StringTable.GetString(-54303870) & addressObject.addressNumber, 4)
                Case SageAddressTypes.SUPPLIER
                    supplier = addressObject.supplier.reference
                    taxCodeName = addressObject.vatCode.name
                    vatNumber = addressObject.vatNumber
                    addressKey = Left(supplier & StringTable.GetString(-54304197), 8) & Right(StringTable.GetString(-54303870) & addressObject.addressNumber, 4)
            End Select

            ' Objects built from a full session record are marked complete; setAddresses later
            ' overwrites this flag with its own argument.
            Me.fullyLoaded = True
        End Sub

        Public Property sageAddressType As SageAddressTypes
        ''' <summary>
        ''' Filled only by the populating constructor; toCode returns it.
        ''' </summary>
        Public Property addressKey As String
        Public Property addressLine1 As String
        Public Property addressLine2 As String
        Public Property addressLine3 As String
        Public Property addressLine4 As String
        Public Property addressLine5 As String
        Public Property addressNumber As Integer
        Public Property addressType As Integer
        Public Property contact As String
        Public Property country As String
        Public Property customer As String
        Public Property description As String
        Public Property email As String
        Public Property fax As String
        Public Property name As String
        Public Property notes As String
        Public Property role As String
        Public Property supplier As String
        ''' <summary>
        ''' Not filled by either constructor. create treats 0 as unset and takes the account's tax
        ''' code instead.
        ''' </summary>
        Public Property taxCodeNumber As Integer
        Public Property taxCodeName As String
        Public Property telephone As String
        Public Property telephone2 As String
        Public Property vatNumber As String
        Public Property fullyLoaded As Boolean

        ''' <summary>
        ''' The first call creates all three stores with an entry for every type, so later code can
        ''' index any type without a key check; after that, only the requested type is cleared and
        ''' marked unloaded.
        ''' </summary>
        Friend Shared Sub resetList(addressType As SageAddressTypes)
            If (addresses Is Nothing) Then addresses = New Dictionary(Of SageAddressTypes, List(Of SageAddress))() From {
                {SageAddressTypes.COMPANY, New List(Of SageAddress)()},
                {SageAddressTypes.CUSTOMER, New List(Of SageAddress)()},
                {SageAddressTypes.SUPPLIER, New List(Of SageAddress)()}
            }
            If (addressDictionary Is Nothing) Then addressDictionary = New Dictionary(Of SageAddressTypes, Dictionary(Of String, List(Of SageAddress)))() From {
                {SageAddressTypes.COMPANY, New Dictionary(Of String, List(Of SageAddress))()},
                {SageAddressTypes.CUSTOMER, New Dictionary(Of String, List(Of SageAddress))()},
                {SageAddressTypes.SUPPLIER, New Dictionary(Of String, List(Of SageAddress))()}
            }

            If (addressListLoaded Is Nothing) Then addressListLoaded = New Dictionary(Of SageAddressTypes, Boolean)() From {
                {SageAddressTypes.COMPANY, False},
                {SageAddressTypes.CUSTOMER, False},
                {SageAddressTypes.SUPPLIER, False}
            }

            ' Clear works on the existing objects rather than replacing them, so anyone holding
            ' the old list or index sees them emptied.
            addresses(addressType).Clear()
            addressDictionary(addressType).Clear()
            addressListLoaded(addressType) = False
        End Sub

        ''' <summary>
        ''' Reloads when the type is not yet loaded or forceReload is True. A filter returns the
        ''' index's own list for that account, or a fresh empty list; no filter returns the shared
        ''' flat list.
        ''' </summary>
        Friend Shared Function getAddresses(sageConnectionMode As Constants.ConnectionMode, addressType As SageAddressTypes, forceReload As Boolean, Optional accountRefFilter As String = Nothing) As List(Of SageAddress)
            If (isAddressListLoaded(addressType) = False) Or forceReload = True Then
                loadAddresses(sageConnectionMode, addressType)
            End If

            ' Only Nothing means no filter; an empty string is treated as an account reference and
            ' looked up in the index.
            If accountRefFilter IsNot Nothing Then
                Try
                    Return getAddressesForAccount(addressType, accountRefFilter)
                Catch ex As KeyNotFoundException
                    Return New List(Of SageAddress)()
                End Try
            Else
                Return addresses(addressType)
            End If
        End Function

        ''' <summary>
        ''' The stores must already exist. A known account yields the cached list itself, so changes
        ''' to it alter the cache; an unknown account yields a new empty list that is not stored.
        ''' </summary>
        Friend Shared Function getAddressesForAccount(addressType As SageAddressTypes, accountRef As String) As List(Of SageAddress)
            Try
                Return addressDictionary(addressType)(accountRef)
            Catch ex As KeyNotFoundException
                Return New List(Of SageAddress)()
            End Try
        End Function

        ''' <summary>
        ''' Returns False until the stores exist. After addAddressesForAccount is given an empty
        ''' list, the account's key is removed and not re-added, so this also reports False.
        ''' </summary>
        Friend Shared Function areAddressesLoadedForAccount(addressType As SageAddressTypes, accountRef As String) As Boolean
            Dim loaded = False
            SyncLock addressesLock
                If addressDictionary IsNot Nothing AndAlso addressDictionary.ContainsKey(addressType) Then
                    loaded = addressDictionary(addressType).ContainsKey(accountRef)
                End If
            End SyncLock

            Return loaded
        End Function

        ''' <summary>
        ''' Leaves the type's loaded flag unchanged, so a later getAddresses on an unloaded type
        ''' still triggers a full load that replaces these entries.
        ''' </summary>
        Friend Shared Sub addAddressesForAccount(addressType As SageAddressTypes, accountRef As String, addressesToAdd As List(Of SageAddress))
            SyncLock addressesLock
                ' The stores are created on first use. Only accountRef's earlier addresses are
                ' replaced, and other accounts of this type are kept.
                If addresses Is Nothing Then resetList(addressType)

                ' Each old address is taken out of the flat list with List.Remove before its index
                ' entry is dropped, so no stale objects stay in either store.
                If addressDictionary(addressType).ContainsKey(accountRef) Then
                    For Each oldAddress In addressDictionary(addressType)(accountRef)
                        addresses(addressType).Remove(oldAddress)
                    Next
                    addressDictionary(addressType).Remove(accountRef)
                End If

                ' New entries go to the end of the flat list, so its order no longer follows file
                ' order.
                addresses(addressType).AddRange(addressesToAdd)
                ' Index keys come from each address's own customer or supplier field, not from
                ' accountRef, so an address whose reference differs from accountRef lands under
                ' its own key. A Nothing reference makes ContainsKey throw ArgumentNullException.
                For Each address In addressesToAdd
                    Dim key As String = Nothing

                    Select Case addressType
                        Case SageAddressTypes.COMPANY
                            key = StringTable.GetString(-54304159)      'no need for a key, there's only one company
                        Case SageAddressTypes.CUSTOMER
                            key = address.customer
                        Case SageAddressTypes.SUPPLIER
                            key = address.supplier
                    End Select

                    If Not addressDictionary(addressType).ContainsKey(key) Then
                        addressDictionary(addressType).Add(key, New List(Of SageAddress))
                    End If

                    addressDictionary(addressType)(key).Add(address)

                Next
            End SyncLock
        End Sub


        ''' <summary>
        ''' Loads on demand just as getAddresses does, then copies the index keys into a SortedList
        ''' to return them in the default string order, e.g. B01, A02 becomes A02, B01. Company
        ''' yields its single fixed key.
        ''' </summary>
        Friend Shared Function getAddressAccounts(sageConnectionMode As Constants.ConnectionMode, addressType As SageAddressTypes, forceReload As Boolean) As List(Of String)
            If (isAddressListLoaded(addressType) = False) Or forceReload = True Then
                loadAddresses(sageConnectionMode, addressType)
            End If

            Dim result As New SortedList(Of String, String)

            For Each item As String In addressDictionary(addressType).Keys.ToList
                result.Add(item, item)
            Next

            Return result.Keys.ToList

        End Function

        ''' <summary>
        ''' A Nothing list is ignored and the loaded flag stays as it was. The given list is adopted
        ''' rather than copied, so the caller's later changes to it reach the cache, and every
        ''' address gets its fullyLoaded flag overwritten.
        ''' </summary>
        Friend Shared Sub setAddresses(addressType As SageAddressTypes, newAddresses As List(Of SageAddress), fullyLoadedValueToSetForAll As Boolean)
            If newAddresses IsNot Nothing Then
                SyncLock addressesLock
                    ' Empties the previous list and index for this type before the new list
                    ' replaces the list in the store.
                    resetList(addressType)

                    addresses(addressType) = newAddresses

                    For Each address In addresses(addressType)
                        address.fullyLoaded = fullyLoadedValueToSetForAll

                        Dim key As String = Nothing

                        Select Case addressType
                            Case SageAddressTypes.COMPANY
                                key = StringTable.GetString(-54304159)      'no need for a key, there's only one company
                            Case SageAddressTypes.CUSTOMER
                                key = address.customer
                            Case SageAddressTypes.SUPPLIER
                                key = address.supplier
                        End Select

                        ' Each key gets its own list on first sight, so an account with three
                        ' addresses ends up with one key holding a list of three.
                        If Not addressDictionary(addressType).ContainsKey(key) Then
                            addressDictionary(addressType).Add(key, New List(Of SageAddress))
                        End If

                        addressDictionary(addressType)(key).Add(address)
                    Next
                    ' Set only after every address is indexed. If a Nothing key throws part way,
                    ' the new list is already in place but the type is still reported as not
                    ' loaded.
                    addressListLoaded(addressType) = True
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Lazily creates the flag dictionary with all three types False. An enum value outside the
        ''' three throws KeyNotFoundException.
        ''' </summary>
        Friend Shared Function isAddressListLoaded(addressType As SageAddressTypes) As Boolean
            If addressListLoaded Is Nothing Then
                addressListLoaded = New Dictionary(Of SageAddressTypes, Boolean)() From {
                {SageAddressTypes.COMPANY, False},
                {SageAddressTypes.CUSTOMER, False},
                {SageAddressTypes.SUPPLIER, False}
            }
            End If

            Return addressListLoaded(addressType)
        End Function

        ''' <summary>
        ''' Parameterless shortcuts that fix the type for callers needing a no-argument check.
        ''' </summary>
        Friend Shared Function isAddressListLoadedCompany() As Boolean
            Return isAddressListLoaded(SageAddressTypes.COMPANY)
        End Function

        Friend Shared Function isAddressListLoadedCustomer() As Boolean
            Return isAddressListLoaded(SageAddressTypes.CUSTOMER)
        End Function

        Friend Shared Function isAddressListLoadedSupplier() As Boolean
            Return isAddressListLoaded(SageAddressTypes.SUPPLIER)
        End Function


        ''' <summary>
        ''' Direct file reading is used only when the boolean setting is False and the product code
        ''' is 21 to 31. For example, code 27 with the setting False reads files; code 32, or any
        ''' code with the setting True, goes through the session objects.
        ''' </summary>
        Friend Shared Sub loadAddresses(sageConnectionMode As Constants.ConnectionMode, addressTypeToLoad As SageAddressTypes)
            If AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54304161)) = False Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadAddressesByDirectFileAccess(addressTypeToLoad, sageVersion)
                        Exit Sub
                End Select
            End If

            Dim addressList As New List(Of SageAddress)

            Dim addressDataObject = Nothing
            Dim datafileObject = Nothing

            Select Case addressTypeToLoad
                Case SageAddressTypes.COMPANY
                    ' CBool turns the connection mode enum into the Boolean GetHandle expects:
                    ' zero is False, any other value True.
                    addressDataObject = SageAccountsSession.GetHandle(CBool(sageConnectionMode), False).companyAddressRecord
                    datafileObject = SageAccountsSession.GetHandle(CBool(sageConnectionMode), False).companyAddressRecords
                Case SageAddressTypes.CUSTOMER
                    addressDataObject = SageAccountsSession.GetHandle(CBool(sageConnectionMode), False).customerAddressRecord
                    datafileObject = SageAccountsSession.GetHandle(CBool(sageConnectionMode), False).customerAddressRecords
                Case SageAddressTypes.SUPPLIER
                    addressDataObject = SageAccountsSession.GetHandle(CBool(sageConnectionMode), False).supplierAddressRecord
                    datafileObject = SageAccountsSession.GetHandle(CBool(sageConnectionMode), False).supplierAddressRecords
            End Select

            ' Each element of the late-bound collection is copied into a new SageAddress, so the
            ' cache holds plain values rather than session record objects.
            For Each address In datafileObject
                addressDataObject = address
                Dim newAddress = New SageAddress(addressTypeToLoad, addressDataObject)
                addressList.Add(newAddress)
            Next

            ' Drops the references to the session objects once their values are copied.
            addressDataObject = Nothing
            datafileObject = Nothing

            ' Marks every address loaded from the session as complete.
            setAddresses(addressTypeToLoad, addressList, True)

        End Sub

        ''' <summary>
        ''' A type outside the three leaves the file name Nothing and the layout at -1. Three
        ''' information entries (23000, 23001, 23002) are logged: before reading, after reading and
        ''' after caching.
        ''' </summary>
        Friend Shared Sub loadAddressesByDirectFileAccess(addressTypeToLoad As SageAddressTypes, sageVersion As Integer)
            Dim addressList As New List(Of SageAddress)

            Dim sageDta As String = Nothing
            Dim datafileObject As Sage50FileLayout.Sage50AccountsDtaFile = CType(-1, Sage50FileLayout.Sage50AccountsDtaFile)

            Select Case addressTypeToLoad
                Case SageAddressTypes.COMPANY
                    sageDta = StringTable.GetString(-54303671)
                    datafileObject = Sage50FileLayout.Sage50AccountsDtaFile.COMDA
                Case SageAddressTypes.CUSTOMER
                    sageDta = StringTable.GetString(-54303559)
                    datafileObject = Sage50FileLayout.Sage50AccountsDtaFile.SALDA
                Case SageAddressTypes.SUPPLIER
                    sageDta = StringTable.GetString(-54303575)
                    datafileObject = Sage50FileLayout.Sage50AccountsDtaFile.PURDA
            End Select

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54304002) & sageDta & StringTable.GetString(-54301379), 23000, 23, 0)


            ' All records of the file come back as byte arrays in file order.
            Dim addressLines As List(Of Byte()) = RecordFile.OpenRecords(sageDta, datafileObject, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54304035) & sageDta & StringTable.GetString(-54301379), 23001, 23, 0)


            For index = 0 To addressLines.Count - 1
                Dim addressLine = addressLines(index)

                ' The loop index is passed as the record number. Rows that yield Nothing are
                ' dropped, so list positions can differ from file positions.
                Dim newAddress = getAddressObjectFromDtaRecord(sageVersion, addressLine, Nothing, index, addressTypeToLoad)

                If newAddress IsNot Nothing Then
                    addressList.Add(newAddress)
                End If
            Next

            setAddresses(addressTypeToLoad, addressList, True)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54304455) & sageDta & StringTable.GetString(-54301379), 23002, 23, 0)

        End Sub


        ''' <summary>
        ''' The first eight bytes are read as Windows-1252 text and trimmed to give the account
        ''' reference. With no As clause the function returns Object, and the String conversion
        ''' happens at the call site.
        ''' </summary>
        Friend Shared Function extractAccountRefFromAddressDataRow(addressRow As Byte())
            Return Sage50FileLayout.ReadCp1252String(addressRow, 0, 8).Trim
        End Function

        ''' <summary>
        ''' These three adapters match the ObjectFactory shape that getDelegateForAddressType hands
        ''' to LoadBatch; each one fixes the address type and passes the row on.
        ''' </summary>
        Friend Shared Function getAddressObjectFromDtaRecordCompany(sageVersion As Integer, addressRow As Byte(), notProvidedKeyField As Object, dataFileRecordNumber As Integer, isDataCacheLoad As Boolean) As SageDataObject
            Return getAddressObjectFromDtaRecord(sageVersion, addressRow, notProvidedKeyField, dataFileRecordNumber, SageAddressTypes.COMPANY)
        End Function

        Friend Shared Function getAddressObjectFromDtaRecordCustomer(sageVersion As Integer, addressRow As Byte(), notProvidedKeyField As Object, dataFileRecordNumber As Integer, isDataCacheLoad As Boolean) As SageDataObject
            Return getAddressObjectFromDtaRecord(sageVersion, addressRow, notProvidedKeyField, dataFileRecordNumber, SageAddressTypes.CUSTOMER)
        End Function

        Friend Shared Function getAddressObjectFromDtaRecordSupplier(sageVersion As Integer, addressRow As Byte(), notProvidedKeyField As Object, dataFileRecordNumber As Integer, isDataCacheLoad As Boolean) As SageDataObject
            Return getAddressObjectFromDtaRecord(sageVersion, addressRow, notProvidedKeyField, dataFileRecordNumber, SageAddressTypes.SUPPLIER)
        End Function

        ''' <summary>
        ''' Returns Nothing for rows whose reference contains character 255 or equals a fixed string
        ''' table value, and for any product code outside 21 to 31. Otherwise each code from 21 to
        ''' 31 goes to its own layout parser.
        ''' </summary>
        Friend Shared Function getAddressObjectFromDtaRecord(sageVersion As Integer, addressRow As Byte(), notProvidedKeyField As Object, dataFileRecordNumber As Integer, addressTypeToLoad As SageAddressTypes) As SageAddress
            Dim newAddress As SageAddress = Nothing
            Dim accountRef As String = extractAccountRefFromAddressDataRow(addressRow)

            ' Or evaluates both tests; the row is parsed only when neither matches.
            If Not (accountRef.Contains(Chr(255)) Or accountRef.Equals(StringTable.GetString(-54304482))) Then
                Select Case sageVersion
                    Case 21
                        newAddress = SageRecordParser3.ParseSageAddress(addressTypeToLoad, addressRow)
                    Case 22
                        newAddress = RecordParser.ParseSageAddress(addressTypeToLoad, addressRow)
                    Case 23
                        newAddress = SageRecordParser4.ParseSageAddress(addressTypeToLoad, addressRow)
                    Case 24
                        newAddress = RecordParsers.ParseSageAddress(addressTypeToLoad, addressRow)
                    Case 25
                        newAddress = SageRecordParser2.ParseSageAddress(addressTypeToLoad, addressRow)
                    Case 26
                        newAddress = SageRecordReader.BuildSageAddress(addressTypeToLoad, addressRow)
                    Case 27
                        newAddress = SageRecordMapper.MapSageAddress(addressTypeToLoad, addressRow)
                    Case 28
                        newAddress = RecordMapper.ReadAddress(addressTypeToLoad, addressRow)
                    Case 29
                        newAddress = RecordLoader.LoadSageAddress(addressTypeToLoad, addressRow)
                    Case 30
                        newAddress = SageRecordMapper2.ParseSageAddress(addressTypeToLoad, addressRow)
                    Case 31
                        newAddress = RecordParser2.ParseSageAddress(addressTypeToLoad, addressRow)
                End Select
            End If

            Return newAddress
        End Function

        ''' <summary>
        ''' Switches on the integer addressType, not on sageAddressType. Values 0, 1 and 2 map to
        ''' separate strings, and any other value returns the same string as 1.
        ''' </summary>
        Friend Function addressTypeToString() As String
            Select Case addressType
                Case 0
                    Return StringTable.GetString(-54304497)
                Case 1
                    Return StringTable.GetString(-54304396)
                Case 2
                    Return StringTable.GetString(-54304422)
                Case Else
                    Return StringTable.GetString(-54304396)
            End Select
        End Function

        ''' <summary>
        ''' Returns addressKey, which is Nothing for an instance made with the parameterless
        ''' constructor.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return addressKey
        End Function

        ''' <summary>
        ''' The caller supplies the starting record number; the file name, type code and row factory
        ''' are looked up by address type, and the index file settings are the shared defaults.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer, addressType As SageAddressTypes) As SageDataBatch
            Return SageDataObject.LoadBatch(nextRecordNumberToLoad, INDEX_FILE_NAME, INDEX_FILE_TYPE, getDataFileNameForAddressType(addressType), getDataFileTypeForAddressType(addressType),
                                         Nothing, Nothing, Nothing, getDelegateForAddressType(addressType))
        End Function

        Friend Shared Function getDataFileNameForAddressType(addressType As SageAddressTypes) As String
            Select Case addressType
                Case SageAddressTypes.COMPANY
                    Return DATA_FILE_NAME_COMPANY
                Case SageAddressTypes.CUSTOMER
                    Return DATA_FILE_NAME_CUSTOMER
                Case SageAddressTypes.SUPPLIER
                    Return DATA_FILE_NAME_SUPPLIER
                Case Else
                    ' A type outside the three gives Nothing here, 0 from the type lookup and no
                    ' factory, and all three reach LoadBatch.
                    Return Nothing
            End Select
        End Function

        Friend Shared Function getDataFileTypeForAddressType(addressType As SageAddressTypes) As Integer
            Select Case addressType
                Case SageAddressTypes.COMPANY
                    Return DATA_FILE_TYPE_COMPANY
                Case SageAddressTypes.CUSTOMER
                    Return DATA_FILE_TYPE_CUSTOMER
                Case SageAddressTypes.SUPPLIER
                    Return DATA_FILE_TYPE_SUPPLIER
                Case Else
                    ' Nothing returned from an Integer function becomes 0.
                    Return Nothing
            End Select
        End Function

        Friend Shared Function getDelegateForAddressType(addressType As SageAddressTypes) As SageDataObject.ObjectFactory
            Select Case addressType
                Case SageAddressTypes.COMPANY
                    Return AddressOf getAddressObjectFromDtaRecordCompany
                Case SageAddressTypes.CUSTOMER
                    Return AddressOf getAddressObjectFromDtaRecordCustomer
                Case SageAddressTypes.SUPPLIER
                    Return AddressOf getAddressObjectFromDtaRecordSupplier
                Case Else
                    Return Nothing
            End Select
        End Function


        ''' <summary>
        ''' Writes this instance as a new address through the session in VBSCRIPT mode. The steps
        ''' run in order: find the owning account, fill blank fields, check the country, check the
        ''' tax code for customers and suppliers, copy the fields, then save. Any failed check
        ''' throws RecoverableException before anything is saved. The shared caches are not updated,
        ''' so the new address appears only after a forced reload.
        ''' </summary>
        Friend Sub create()
            'fix by forcing new addresses to use default country code unless explicitly overridden.

            Dim sage As Constants.ConnectionMode = Constants.ConnectionMode.VBSCRIPT


            Dim sageAddresses = Nothing
            Dim sageCustomer As Object = Nothing
            Dim sageSupplier As Object = Nothing

            Dim setTaxDetails As Boolean = False

            Dim countries As Object = SageAccountsSession.GetHandle(CBool(sage), False).countries


            Select Case sageAddressType
                Case SageAddressTypes.COMPANY
                    sageAddresses = SageAccountsSession.GetHandle(CBool(sage), False).companyAddresses

                    Dim companyAddressFile As Object = SageAccountsSession.GetHandle(CBool(sage), False).companyAddressFile

                    ' In VB a Nothing string compares equal to String.Empty, so an unset country
                    ' is filled as well as an empty one.
                    If country = String.Empty Then
                        country = SetupData.getDefaultCountryCode()
                    End If

                    setTaxDetails = False

                    ' The new number is one above the largest in the file, so 7 gives 8; it is
                    ' passed to exists, and the Boolean result is not kept.
                    Dim newAddressNumber As Integer = companyAddressFile.largestExistingAddress + 1
                    sageAddresses.exists(newAddressNumber)

                Case SageAddressTypes.CUSTOMER
                    ' The account is found by setting its key field to the customer reference and
                    ' seeking; a miss throws with the reference in the message.
                    sageCustomer = SageAccountsSession.GetHandle(CBool(sage), False).customers(StringTable.GetString(-54300867))
                    sageCustomer.fields.item(StringTable.GetString(-54304274)).value = customer
                    If Not sageCustomer.seek(False) Then
                        Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54304711) & customer & StringTable.GetString(-54301379))
                    End If

                    ' A blank country or VAT number is taken from the customer record, so values
                    ' the caller set are kept.
                    If country = String.Empty Then
                        country = sageCustomer.fields.item(StringTable.GetString(-54304754)).value
                    End If

                    If vatNumber = String.Empty Then
                        vatNumber = sageCustomer.fields.item(StringTable.GetString(-54304653)).value
                    End If

                    setTaxDetails = True

                    ' taxCodeNumber = Nothing compares to 0, so 0 counts as unset and the
                    ' customer's code replaces it; an explicit code 0 cannot be kept this way.
                    If (taxCodeNumber = Nothing) Then
                        taxCodeNumber = sageCustomer.fields.item(StringTable.GetString(-54304666)).value
                    End If


                    sageAddresses = SageAccountsSession.GetHandle(CBool(sage), False).customerAddresses

                    Dim newAddressNumber As Integer = SageAccountsSession.GetHandle(CBool(sage), False).customerAddressFile.largestExistingAddress + 1
                    sageAddresses.exists(customer, newAddressNumber)

                Case SageAddressTypes.SUPPLIER
                    ' Looked up just as the customer is, but the default tax code is read from a
                    ' different field entry than the customer's.
                    sageSupplier = SageAccountsSession.GetHandle(CBool(sage), False).suppliers(StringTable.GetString(-54300881))
                    sageSupplier.fields.item(StringTable.GetString(-54304274)).value = supplier
                    If Not sageSupplier.seek(False) Then
                        Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54304598) & supplier & StringTable.GetString(-54301379))
                    End If

                    If country = String.Empty Then
                        country = sageSupplier.fields.item(StringTable.GetString(-54304754)).value
                    End If

                    If vatNumber = String.Empty Then
                        vatNumber = sageSupplier.fields.item(StringTable.GetString(-54304653)).value
                    End If

                    setTaxDetails = True

                    If (taxCodeNumber = Nothing) Then
                        taxCodeNumber = sageSupplier.fields.item(StringTable.GetString(-54304525)).value
                    End If

                    sageAddresses = SageAccountsSession.GetHandle(CBool(sage), False).supplierAddresses


                    Dim newAddressNumber As Integer = SageAccountsSession.GetHandle(CBool(sage), False).supplierAddressFile.largestExistingAddress + 1
                    sageAddresses.exists(supplier, newAddressNumber)

            End Select

            ' Checked for all three types after the defaults are applied, so a company with a
            ' blank country is checked against the default country code.
            If Not countries.exists(country) Then
                Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54304554) & country & StringTable.GetString(-54301379))
            End If

            Dim vatCodes = Nothing

            ' Only customer and supplier addresses carry tax details; company addresses skip this
            ' check.
            If (setTaxDetails) Then
                vatCodes = SageAccountsSession.GetHandle(CBool(sage), False).vatCodes
                If Not vatCodes.exists(taxCodeNumber) Then
                    Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54296806) & taxCodeNumber & StringTable.GetString(-54301379))
                Else
                    sageAddresses.vatCode = vatCodes
                End If
            End If

            sageAddresses.addressLine1 = addressLine1
            sageAddresses.addressLine2 = addressLine2
            sageAddresses.addressLine3 = addressLine3
            sageAddresses.addressLine4 = addressLine4
            sageAddresses.addressLine5 = addressLine5

            sageAddresses.country = countries

            sageAddresses.addressType = addressType

            sageAddresses.role = role
            sageAddresses.contact = contact

            sageAddresses.description = description
            sageAddresses.email = email
            sageAddresses.fax = fax
            sageAddresses.name = name
            sageAddresses.notes = notes
            sageAddresses.telephone = telephone
            sageAddresses.telephone2 = telephone2
            sageAddresses.vatNumber = vatNumber

            ' save returning False throws RecoverableException.
            If Not sageAddresses.save Then
                Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54296729))
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Members take the values 0, 1 and 2 in declaration order; this type is separate from the
    ''' integer addressType property that addressTypeToString reads.
    ''' </summary>
    Public Enum SageAddressTypes
        COMPANY
        CUSTOMER
        SUPPLIER
    End Enum

End Module
