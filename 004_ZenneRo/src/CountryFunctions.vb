' Keeps one shared cache of country records for the whole process. It loads the cache on first
' use, either by reading the country data file directly or through a data object from the accounts
' session, and answers lookups by code, by name or for the default code. Both loaders build a
' list, drop records whose code is empty and pass the list to setCountries. setCountries removes
' repeated codes, builds a dictionary keyed by code and sets the loaded flag, all under a shared
' lock. Each finder checks that flag first and loads when it is clear, so a call to resetList
' followed by any finder causes a fresh load. A code missing from the dictionary can be translated
' once, through a fixed table and then through a mapping kept in settings, before a second lookup.
Imports AdvantageCommonCode

Friend Module CountryFunctions

    ''' <summary>
    ''' Two Country objects are equal here when their COUNTRY_CODE strings compare equal, and name,
    ''' EU flag, VAT format and record number are ignored. Both loaders and setCountries pass this
    ''' comparer to Contains, so only the first record for each code is kept.
    ''' </summary>
    Private NotInheritable Class CountryCodeComparer
        Implements IEqualityComparer(Of Country)

        Public Overloads Function Equals(x As Country, y As Country) As Boolean Implements IEqualityComparer(Of Country).Equals
            ' The VB string = operator treats Nothing and the empty string as equal, so a record
            ' with a Nothing code matches one with an empty code. The callers filter out both
            ' before they compare.
            If x.COUNTRY_CODE = y.COUNTRY_CODE Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Hashes only the code so that it agrees with Equals: two records with the same code get
        ''' the same hash whatever their other fields hold.
        ''' </summary>
        Public Overloads Function GetHashCode(obj As Country) As Integer Implements IEqualityComparer(Of Country).GetHashCode
            Return obj.COUNTRY_CODE.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' One country record, plus the shared cache that every finder below reads, kept in the class's
    ''' shared members. Instances are built by loadCountries, by loadCountriesByDirectFileAccess, or
    ''' by whoever calls setCountries.
    ''' </summary>
    <Serializable()> <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)> Public Class Country
        Inherits SageDataObject

        ''' <summary>
        ''' Guards only the swap in setCountries and the read in getCountries. The other finders
        ''' read countryList, countryDictionary and countryListLoaded without taking it, and the
        ''' loaders fetch and parse their data outside it.
        ''' </summary>
        Private Shared countryLock As New Object
        ''' <summary>
        ''' Deduplicated records in load order, the same Country objects that countryDictionary
        ''' holds. It is Nothing until the first setCountries and again after resetList.
        ''' </summary>
        Private Shared countryList As List(Of Country) = Nothing
        ''' <summary>
        ''' The same records keyed by COUNTRY_CODE. ToDictionary is given no comparer, so keys use
        ''' the default case-sensitive string comparison and "gb" does not find "GB".
        ''' </summary>
        Private Shared countryDictionary As Dictionary(Of String, Country) = Nothing
        ''' <summary>
        ''' Set True only at the end of setCountries, after both collections are built, and cleared
        ''' by resetList. Each finder tests it to decide whether to load first.
        ''' </summary>
        Private Shared countryListLoaded As Boolean = False


        Property COUNTRY_CODE As String

        Property COUNTRY_NAME As String

        Property EU_MEMBER As Short

        Property VAT_FORMAT As String

        ''' <summary>
        ''' The record's position in its source: the data object's RecordNumber on the session path,
        ''' or the 1-based index into the file's record list on the direct file path.
        ''' </summary>
        Property RecordNumber As Integer

        ''' <summary>
        ''' Meets the SageDataObject contract with the stored RecordNumber, which the loaders set
        ''' before setCountries.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        ''' <summary>
        ''' Reports the flag only. Unlike the finders, it never starts a load.
        ''' </summary>
        Friend Shared Function isCountryDataLoaded() As Boolean
            Return countryListLoaded
        End Function

        ''' <summary>
        ''' The old list and dictionary are dropped, not cleared, so a list that getCountries
        ''' handed out earlier keeps its contents. This method takes no lock of its own.
        ''' </summary>
        Friend Shared Sub resetList()
            countryList = Nothing
            countryDictionary = Nothing

            ' The next finder call sees the cleared flag and reloads. Until then countryDictionary
            ' is Nothing, so nothing should read it without checking the flag first.
            countryListLoaded = False
        End Sub

        ''' <summary>
        ''' Loads on first use, then answers with a dictionary key test. Any exception from the test
        ''' is swallowed and reported as False, whether it comes from a Nothing code or from a
        ''' dictionary left Nothing. No alternate-code mapping is applied, so "GB" yields False when
        ''' the list holds only "UK", although getCountryFromList would find that record.
        ''' </summary>
        Friend Shared Function countryListContainsCountryCode(ByVal countryCodeToFind As String) As Boolean
            If Not countryListLoaded Then
                loadCountries(Constants.ConnectionMode.DATA)
            End If
            Dim foundCountry As Boolean

            Try
                foundCountry = countryDictionary.ContainsKey(countryCodeToFind)
            Catch
                foundCountry = False
            End Try

            Return foundCountry
        End Function

        ''' <summary>
        ''' Only this method can force a reload or choose the connection mode; the other finders
        ''' always load in DATA mode. It returns the shared list itself, which a later reload
        ''' replaces without emptying.
        ''' </summary>
        Friend Shared Function getCountries(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of Country)

            ' A forced reload replaces the shared collections with new ones. A caller still
            ' holding the list returned earlier keeps the old records.
            If forceReload Or Not countryListLoaded Then
                loadCountries(connectionMode)
            End If

            ' The lock only orders this read after a setCountries that holds the lock. The load
            ' above ran without it, so another thread's setCountries can swap in a different list
            ' between the load and this read.
            SyncLock countryLock
                Return countryList
            End SyncLock

        End Function

        ''' <summary>
        ''' Replaces the cache with newCountries. Records with an empty or Nothing code are skipped,
        ''' and for a repeated code only the first record is kept, with each later one logged as
        ''' warning 55003. Example: codes UK, "", UK, FR give a list of the first UK and FR, with
        ''' one warning. A Nothing argument leaves the existing cache and flag untouched.
        ''' </summary>
        Friend Shared Sub setCountries(ByVal newCountries As List(Of Country))
            If newCountries IsNot Nothing Then
                SyncLock countryLock
                    ' resetList clears the flag before the rebuild. If the dictionary build below
                    ' throws, countryList holds the new records, countryDictionary stays Nothing
                    ' and the flag stays False, so the next finder call reloads.
                    resetList()
                    countryList = New List(Of Country)

                    For Each candidate As Country In newCountries
                        ' VB compares Nothing and String.Empty as equal, so this test drops both.
                        If candidate.COUNTRY_CODE <> String.Empty Then
                            ' Contains scans the whole list for each candidate, so this pass is
                            ' quadratic in the number of records.
                            If countryList.Contains(candidate, New CountryCodeComparer) Then
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Found an invalid country (" & candidate.COUNTRY_CODE & ") in list, ignoring it", 55003, 0, 0)
                            Else
                                countryList.Add(candidate)
                            End If
                        End If
                    Next

                    Try
                        ' Keys use the dictionary's default comparer, not CountryCodeComparer. A
                        ' duplicate-key ArgumentException becomes a RecoverableException, and the
                        ' flag below is then not set.
                        countryDictionary = countryList.ToDictionary(Function(c) c.COUNTRY_CODE)
                    Catch ex As ArgumentException
                        Throw New RecoverableException(ErrorStrings.COUNTRY_LIST_CONTAINS_DUPLICATES)
                    End Try

                    ' Set last, only after both collections are in place.
                    countryListLoaded = True
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Finds the record for a code in two steps. First comes a direct dictionary lookup. On
        ''' KeyNotFoundException the code is translated once and looked up again, and a failed
        ''' second lookup throws ReportGenerationException. A Nothing code raises
        ''' ArgumentNullException from the dictionary, which the KeyNotFoundException catch does not
        ''' handle.
        ''' </summary>
        Friend Shared Function getCountryFromList(ByVal countryCodeToFind As String) As Country
            If Not countryListLoaded Then
                loadCountries(Constants.ConnectionMode.DATA)
            End If

            Dim foundCountry As Country

            Try
                foundCountry = countryDictionary.Item(countryCodeToFind)
            Catch ex As KeyNotFoundException


                ' Translates the missing code through a fixed table of two-letter pairs. It runs
                ' only after the direct lookup fails, so a code already in the list is never
                ' translated. Example: "GB" not in the list becomes "UK", and "DE" becomes "GM".
                ' Several codes can land on one target: AI, AX, BQ and CW all become AV. Some
                ' entries map a code to itself, such as "AE" to "AE", and for those the second
                ' lookup repeats the first.
                Select Case countryCodeToFind
                    Case "AD" ' AD
                        countryCodeToFind = "AN"
                    Case "AE" ' AE
                        countryCodeToFind = "AE"
                    Case "AF" ' AF
                        countryCodeToFind = "AF"
                    Case "AG" ' AG
                        countryCodeToFind = "AC"
                    Case "AI" ' AI
                        countryCodeToFind = "AV"
                    Case "AL" ' AL
                        countryCodeToFind = "AL"
                    Case "AM" ' AM
                        countryCodeToFind = "AM"
                    Case "AO" ' AO
                        countryCodeToFind = "AO"
                    Case "AQ" ' AQ
                        countryCodeToFind = "AY"
                    Case "AR" ' AR
                        countryCodeToFind = "AG"
                    Case "AS" ' AS
                        countryCodeToFind = "AQ"
                    Case "AT" ' AT
                        countryCodeToFind = "AT"
                    Case "AU" ' AU
                        countryCodeToFind = "AS"
                    Case "AW" ' AW
                        countryCodeToFind = "AR"
                    Case "AX" ' AX
                        countryCodeToFind = "AV"
                    Case "AZ" ' AZ
                        countryCodeToFind = "AJ"
                    Case "BA" ' BA
                        countryCodeToFind = "BK"
                    Case "BB" ' BB
                        countryCodeToFind = "BB"
                    Case "BD" ' BD
                        countryCodeToFind = "BG"
                    Case "BE" ' BE
                        countryCodeToFind = "BE"
                    Case "BF" ' BF
                        countryCodeToFind = "UV"
                    Case "BG" ' BG
                        countryCodeToFind = "BU"
                    Case "BH" ' BH
                        countryCodeToFind = "BA"
                    Case "BI" ' BI
                        countryCodeToFind = "BY"
                    Case "BJ" ' BJ
                        countryCodeToFind = "BN"
                    Case "BL" ' BL
                        countryCodeToFind = "TB"
                    Case "BM" ' BM
                        countryCodeToFind = "BD"
                    Case "BN" ' BN
                        countryCodeToFind = "BX"
                    Case "BO" ' BO
                        countryCodeToFind = "BL"
                    Case "BQ" ' BQ
                        countryCodeToFind = "AV"
                    Case "BR" ' BR
                        countryCodeToFind = "BR"
                    Case "BS" ' BS
                        countryCodeToFind = "BF"
                    Case "BT" ' BT
                        countryCodeToFind = "BT"
                    Case "BV" ' BV
                        countryCodeToFind = "BV"
                    Case "BW" ' BW
                        countryCodeToFind = "BC"
                    Case "BY" ' BY
                        countryCodeToFind = "BO"
                    Case "BZ" ' BZ
                        countryCodeToFind = "BH"
                    Case "CA" ' CA
                        countryCodeToFind = "CA"
                    Case "CC" ' CC
                        countryCodeToFind = "KE"
                    Case "CD" ' CD
                        countryCodeToFind = "CG"
                    Case "CF" ' CF
                        countryCodeToFind = "CT"
                    Case "CG" ' CG
                        countryCodeToFind = "CF"
                    Case "CH" ' CH
                        countryCodeToFind = "SZ"
                    Case "CI" ' CI
                        countryCodeToFind = "IV"
                    Case "CK" ' CK
                        countryCodeToFind = "CW"
                    Case "CL" ' CL
                        countryCodeToFind = "CI"
                    Case "CM" ' CM
                        countryCodeToFind = "CM"
                    Case "CN" ' CN
                        countryCodeToFind = "CH"
                    Case "CO" ' CO
                        countryCodeToFind = "CO"
                    Case "CR" ' CR
                        countryCodeToFind = "CR"
                    Case "CU" ' CU
                        countryCodeToFind = "CU"
                    Case "CV" ' CV
                        countryCodeToFind = "CV"
                    Case "CW" ' CW
                        countryCodeToFind = "AV"
                    Case "CX" ' CX
                        countryCodeToFind = "KT"
                    Case "CY" ' CY
                        countryCodeToFind = "CY"
                    Case "CZ" ' CZ
                        countryCodeToFind = "EX"
                    Case "DE" ' DE
                        countryCodeToFind = "GM"
                    Case "DJ" ' DJ
                        countryCodeToFind = "DJ"
                    Case "DK" ' DK
                        countryCodeToFind = "DA"
                    Case "DM" ' DM
                        countryCodeToFind = "DO"
                    Case "DO" ' DO
                        countryCodeToFind = "DR"
                    Case "DZ" ' DZ
                        countryCodeToFind = "AG"
                    Case "EC" ' EC
                        countryCodeToFind = "EC"
                    Case "EE" ' EE
                        countryCodeToFind = "EN"
                    Case "EG" ' EG
                        countryCodeToFind = "EG"
                    Case "EH" ' EH
                        countryCodeToFind = "WI"
                    Case "ER" ' ER
                        countryCodeToFind = "ER"
                    Case "ES" ' ES
                        countryCodeToFind = "SP"
                    Case "ET" ' ET
                        countryCodeToFind = "ET"
                    Case "FI" ' FI
                        countryCodeToFind = "FI"
                    Case "FJ" ' FJ
                        countryCodeToFind = "FJ"
                    Case "FK" ' FK
                        countryCodeToFind = "FK"
                    Case "FM" ' FM
                        countryCodeToFind = "FM"
                    Case "FO" ' FO
                        countryCodeToFind = "FR"
                    Case "FR" ' FR
                        countryCodeToFind = "FR"
                    Case "GA" ' GA
                        countryCodeToFind = "GB"
                    Case "GB" ' GB
                        countryCodeToFind = "UK"
                    Case "GD" ' GD
                        countryCodeToFind = "GJ"
                    Case "GE" ' GE
                        countryCodeToFind = "GG"
                    Case "GF" ' GF
                        countryCodeToFind = "FG"
                    Case "GG" ' GG
                        countryCodeToFind = "GK"
                    Case "GH" ' GH
                        countryCodeToFind = "GH"
                    Case "GI" ' GI
                        countryCodeToFind = "GI"
                    Case "GL" ' GL
                        countryCodeToFind = "GL"
                    Case "GM" ' GM
                        countryCodeToFind = "GA"
                    Case "GN" ' GN
                        countryCodeToFind = "GV"
                    Case "GP" ' GP
                        countryCodeToFind = "GP"
                    Case "GQ" ' GQ
                        countryCodeToFind = "GQ"
                    Case "GR" ' GR
                        countryCodeToFind = "GR"
                    Case "GS" ' GS
                        countryCodeToFind = "SX"
                    Case "GT" ' GT
                        countryCodeToFind = "GT"
                    Case "GU" ' GU
                        countryCodeToFind = "GQ"
                    Case "GW" ' GW
                        countryCodeToFind = "PU"
                    Case "GY" ' GY
                        countryCodeToFind = "GY"
                    Case "HK" ' HK
                        countryCodeToFind = "HK"
                    Case "HM" ' HM
                        countryCodeToFind = "HM"
                    Case "HN" ' HN
                        countryCodeToFind = "HO"
                    Case "HR" ' HR
                        countryCodeToFind = "HR"
                    Case "HT" ' HT
                        countryCodeToFind = "HA"
                    Case "HU" ' HU
                        countryCodeToFind = "HU"
                    Case "ID" ' ID
                        countryCodeToFind = "ID"
                    Case "IE" ' IE
                        countryCodeToFind = "EI"
                    Case "IM" ' IM
                        countryCodeToFind = "IM"
                    Case "IL" ' IL
                        countryCodeToFind = "IS"
                    Case "IN" ' IN
                        countryCodeToFind = "IN"
                    Case "IO" ' IO
                        countryCodeToFind = "IO"
                    Case "IQ" ' IQ
                        countryCodeToFind = "IZ"
                    Case "IR" ' IR
                        countryCodeToFind = "IR"
                    Case "IS" ' IS
                        countryCodeToFind = "IC"
                    Case "IT" ' IT
                        countryCodeToFind = "IT"
                    Case "JE" ' JE
                        countryCodeToFind = "JE"
                    Case "JM" ' JM
                        countryCodeToFind = "JM"
                    Case "JO" ' JO
                        countryCodeToFind = "JO"
                    Case "JP" ' JP
                        countryCodeToFind = "JA"
                    Case "KE" ' KE
                        countryCodeToFind = "KE"
                    Case "KG" ' KG
                        countryCodeToFind = "KQ"
                    Case "KH" ' KH
                        countryCodeToFind = "CB"
                    Case "KI" ' KI
                        countryCodeToFind = "KR"
                    Case "KM" ' KM
                        countryCodeToFind = "CN"
                    Case "KN" ' KN
                        countryCodeToFind = "XK"
                    Case "KP" ' KP
                        countryCodeToFind = "KN"
                    Case "KR" ' KR
                        countryCodeToFind = "KS"
                    Case "KV" ' KV
                        countryCodeToFind = "KV"
                    Case "KW" ' KW
                        countryCodeToFind = "KU"
                    Case "KY" ' KY
                        countryCodeToFind = "CJ"
                    Case "KZ" ' KZ
                        countryCodeToFind = "KZ"
                    Case "LA" ' LA
                        countryCodeToFind = "LA"
                    Case "LB" ' LB
                        countryCodeToFind = "LE"
                    Case "LC" ' LC
                        countryCodeToFind = "XX"
                    Case "LI" ' LI
                        countryCodeToFind = "LS"
                    Case "LK" ' LK
                        countryCodeToFind = "CE"
                    Case "LR" ' LR
                        countryCodeToFind = "LI"
                    Case "LS" ' LS
                        countryCodeToFind = "LT"
                    Case "LT" ' LT
                        countryCodeToFind = "LH"
                    Case "LU" ' LU
                        countryCodeToFind = "LU"
                    Case "LV" ' LV
                        countryCodeToFind = "LG"
                    Case "LY" ' LY
                        countryCodeToFind = "LY"
                    Case "MA" ' MA
                        countryCodeToFind = "MO"
                    Case "MC" ' MC
                        countryCodeToFind = "MN"
                    Case "MD" ' MD
                        countryCodeToFind = "MD"
                    Case "ME" ' ME
                        countryCodeToFind = "MJ"
                    Case "MG" ' MG
                        countryCodeToFind = "MA"
                    Case "MH" ' MH
                        countryCodeToFind = "RM"
                    Case "MK" ' MK
                        countryCodeToFind = "MK"
                    Case "ML" ' ML
                        countryCodeToFind = "AL"
                    Case "MM" ' MM
                        countryCodeToFind = "BM"
                    Case "MN" ' MN
                        countryCodeToFind = "MG"
                    Case "MO" ' MO
                        countryCodeToFind = "MC"
                    Case "MP" ' MP
                        countryCodeToFind = "CQ"
                    Case "MQ" ' MQ
                        countryCodeToFind = "MB"
                    Case "MR" ' MR
                        countryCodeToFind = "MR"
                    Case "MS" ' MS
                        countryCodeToFind = "MH"
                    Case "MT" ' MT
                        countryCodeToFind = "MP"
                    Case "MU" ' MU
                        countryCodeToFind = "MV"
                    Case "MV" ' MV
                        countryCodeToFind = "MI"
                    Case "MW" ' MW
                        countryCodeToFind = "MW"
                    Case "MX" ' MX
                        countryCodeToFind = "MX"
                    Case "MY" ' MY
                        countryCodeToFind = "MY"
                    Case "MZ" ' MZ
                        countryCodeToFind = "MZ"
                    Case "NA" ' NA
                        countryCodeToFind = "NM"
                    Case "NC" ' NC
                        countryCodeToFind = "NC"
                    Case "NE" ' NE
                        countryCodeToFind = "NG"
                    Case "NF" ' NF
                        countryCodeToFind = "NF"
                    Case "NG" ' NG
                        countryCodeToFind = "NI"
                    Case "NI" ' NI
                        countryCodeToFind = "NU"
                    Case "NK" ' NK
                        countryCodeToFind = "NK"
                    Case "NL" ' NL
                        countryCodeToFind = "NL"
                    Case "NO" ' NO
                        countryCodeToFind = "NO"
                    Case "NP" ' NP
                        countryCodeToFind = "NP"
                    Case "NR" ' NR
                        countryCodeToFind = "NR"
                    Case "NU" ' NU
                        countryCodeToFind = "NC"
                    Case "NZ" ' NZ
                        countryCodeToFind = "NZ"
                    Case "OM" ' OM
                        countryCodeToFind = "MU"
                    Case "PA" ' PA
                        countryCodeToFind = "PM"
                    Case "PE" ' PE
                        countryCodeToFind = "PE"
                    Case "PF" ' PF
                        countryCodeToFind = "FP"
                    Case "PG" ' PG
                        countryCodeToFind = "PP"
                    Case "PH" ' PH
                        countryCodeToFind = "RP"
                    Case "PK" ' PK
                        countryCodeToFind = "PK"
                    Case "PL" ' PL
                        countryCodeToFind = "PL"
                    Case "PM" ' PM
                        countryCodeToFind = "MJ"
                    Case "PN" ' PN
                        countryCodeToFind = "PC"
                    Case "PR" ' PR
                        countryCodeToFind = "RQ"
                    Case "PS" ' PS
                        countryCodeToFind = "WE"
                    Case "PT" ' PT
                        countryCodeToFind = "PO"
                    Case "PW" ' PW
                        countryCodeToFind = "PS"
                    Case "PY" ' PY
                        countryCodeToFind = "PA"
                    Case "QA" ' QA
                        countryCodeToFind = "QA"
                    Case "RE" ' RE
                        countryCodeToFind = "RE"
                    Case "RO" ' RO
                        countryCodeToFind = "RO"
                    Case "RS" ' RS
                        countryCodeToFind = "RB"
                    Case "RU" ' RU
                        countryCodeToFind = "RS"
                    Case "RW" ' RW
                        countryCodeToFind = "RW"
                    Case "SA" ' SA
                        countryCodeToFind = "SA"
                    Case "SB" ' SB
                        countryCodeToFind = "BP"
                    Case "SC" ' SC
                        countryCodeToFind = "SE"
                    Case "SD" ' SD
                        countryCodeToFind = "SU"
                    Case "SE" ' SE
                        countryCodeToFind = "SW"
                    Case "SG" ' SG
                        countryCodeToFind = "SN"
                    Case "SH" ' SH
                        countryCodeToFind = "HE"
                    Case "SI" ' SI
                        countryCodeToFind = "SI"
                    Case "SJ" ' SJ
                        countryCodeToFind = "SV"
                    Case "SK" ' SK
                        countryCodeToFind = "LO"
                    Case "SL" ' SL
                        countryCodeToFind = "SL"
                    Case "SM" ' SM
                        countryCodeToFind = "SM"
                    Case "SN" ' SN
                        countryCodeToFind = "SG"
                    Case "SO" ' SO
                        countryCodeToFind = "SO"
                    Case "SR" ' SR
                        countryCodeToFind = "NS"
                    Case "SS" ' SS
                        countryCodeToFind = "AA"
                    Case "ST" ' ST
                        countryCodeToFind = "TP"
                    Case "SU" ' SU
                        countryCodeToFind = "UR"
                    Case "SV" ' SV
                        countryCodeToFind = "ES"
                    Case "SX" ' SX
                        countryCodeToFind = "NN"
                    Case "SY" ' SY
                        countryCodeToFind = "SY"
                    Case "SZ" ' SZ
                        countryCodeToFind = "WZ"
                    Case "TA" ' TA
                        countryCodeToFind = "TA"
                    Case "TC" ' TC
                        countryCodeToFind = "TK"
                    Case "TD" ' TD
                        countryCodeToFind = "CD"
                    Case "TF" ' TF
                        countryCodeToFind = "FS"
                    Case "TG" ' TG
                        countryCodeToFind = "TO"
                    Case "TH" ' TH
                        countryCodeToFind = "TH"
                    Case "TJ" ' TJ
                        countryCodeToFind = "TI"
                    Case "TK" ' TK
                        countryCodeToFind = "TL"
                    Case "TL" ' TL
                        countryCodeToFind = "TT"
                    Case "TM" ' TM
                        countryCodeToFind = "TX"
                    Case "TN" ' TN
                        countryCodeToFind = "TS"
                    Case "TO" ' TO
                        countryCodeToFind = "TN"
                    Case "TR" ' TR
                        countryCodeToFind = "TU"
                    Case "TT" ' TT
                        countryCodeToFind = "TD"
                    Case "TV" ' TV
                        countryCodeToFind = "TV"
                    Case "TZ" ' TZ
                        countryCodeToFind = "TZ"
                    Case "UA" ' UA
                        countryCodeToFind = "UP"
                    Case "UG" ' UG
                        countryCodeToFind = "UG"
                    Case "UM" ' UM
                        countryCodeToFind = "OC"
                    Case "US" ' US
                        countryCodeToFind = "OS"
                    Case "UY" ' UY
                        countryCodeToFind = "UY"
                    Case "UZ" ' UZ
                        countryCodeToFind = "UZ"
                    Case "VA" ' VA
                        countryCodeToFind = "VC"
                    Case "VC" ' VC
                        countryCodeToFind = "VC"
                    Case "VE" ' VE
                        countryCodeToFind = "VZ"
                    Case "VG" ' VG
                        countryCodeToFind = "VI"
                    Case "VI" ' VI
                        countryCodeToFind = "VQ"
                    Case "VN" ' VN
                        countryCodeToFind = "VM"
                    Case "VU" ' VU
                        countryCodeToFind = "NH"
                    Case "WF" ' WF
                        countryCodeToFind = "WF"
                    Case "WS" ' WS
                        countryCodeToFind = "WS"
                    Case "YE" ' YE
                        countryCodeToFind = "YE"
                    Case "YT" ' YT
                        countryCodeToFind = "MZ"
                    Case "YU" ' YU
                        countryCodeToFind = "UG"
                    Case "ZA" ' ZA
                        countryCodeToFind = "ZA"
                    Case "ZM" ' ZM
                        countryCodeToFind = "ZA"
                    Case "ZR" ' ZR
                        countryCodeToFind = "CG"
                    Case "ZW" ' ZW
                        countryCodeToFind = "ZI"
                    ' Codes not in the table go to the settings mapping. The RecoverableException
                    ' catch must stay ahead of the Exception catch, because VB runs the first
                    ' Catch that matches. That catch replaces the inner message with one naming
                    ' the code, while any other exception has its message wrapped between the two
                    ' ErrorStrings pieces.
                    Case Else
                        Try
                            countryCodeToFind = lookupCountryCodeMappingFromSettings(countryCodeToFind)
                        Catch exI As RecoverableException
                            Throw New RecoverableException("Found an invalid country (" & countryCodeToFind & ") could not be mapped to a country code")
                        Catch exG As Exception
                            Throw New RecoverableException("Found an invalid country (" & countryCodeToFind & ErrorStrings.COULD_NOT_LOOKUP_CODE_FROM_SETTINGS_TABLE & exG.Message & ErrorStrings.COULD_NOT_LOOKUP_CODE_FROM_SETTINGS_TABLE_END)
                        End Try
                End Select

                ' Only one translation is tried, and the result is not translated again. If "GB"
                ' becomes "UK" and "UK" is also missing, this throws ReportGenerationException
                ' naming "UK", not "GB".
                Try
                    foundCountry = countryDictionary.Item(countryCodeToFind)
                Catch exInner As KeyNotFoundException
                    Throw New ReportGenerationException(ErrorStrings.TRIED_ALL_CASES_STARTER & countryCodeToFind & ErrorStrings.TRIED_ALL_CASES_END)
                End Try
            End Try

            Return foundCountry

        End Function

        ''' <summary>
        ''' Parses a setting of the form FROM-TO/FROM-TO and returns the TO part of the first entry
        ''' whose FROM equals the code. Example: with "Q1-AB/Q2-CD", the code "Q2" yields "CD".
        ''' Entries are read in order and parsing stops at the match. A malformed entry before the
        ''' match throws RecoverableException, one after it is never read, and no match at all also
        ''' throws RecoverableException.
        ''' </summary>
        Private Shared Function lookupCountryCodeMappingFromSettings(ByVal countryCodeToFind As String) As String
            Dim countryCodeMapping_RawValue As String = Settings.getValue(SETTING_KEY_ALTERNATE_TO_SAGE_COUNTRY_CODE_MAP)

            ' The value is split on "/" into entries, and each entry is split on "-" into its FROM
            ' and TO parts.
            Dim countryCodeMap As String() = countryCodeMapping_RawValue.Split("/")

            For i As Integer = 0 To countryCodeMap.Count - 1
                Dim countryCodeMappingEntry As String() = countryCodeMap(i).Split("-")

                ' An entry with no hyphen, or with more than one such as "Q1-A-B", fails this
                ' check and stops the whole lookup.
                If countryCodeMappingEntry.Count <> 2 Then
                    Throw New RecoverableException("The country code mapping setting contains an invalid entry")
                End If
                If countryCodeMappingEntry(0) = countryCodeToFind Then
                    Return countryCodeMappingEntry(1)
                End If
            Next
            Throw New RecoverableException("Could not find country code (" & countryCodeToFind & ") in the country code mapping setting")
        End Function

        ''' <summary>
        ''' Scans countryList in load order and returns the first record whose COUNTRY_NAME equals
        ''' the argument under the VB = operator. No mapping is applied. When nothing matches, it
        ''' throws ReportGenerationException built from the same ErrorStrings pieces as
        ''' getCountryFromList.
        ''' </summary>
        Friend Shared Function getCountryByCountryName(ByVal countryNameToFind As String) As Country
            If Not countryListLoaded Then
                loadCountries(Constants.ConnectionMode.DATA)
            End If

            For Each candidate As Country In countryList

                If candidate.COUNTRY_NAME = countryNameToFind Then
                    Return candidate
                End If

            Next

            Throw New ReportGenerationException(ErrorStrings.TRIED_ALL_CASES_STARTER & countryNameToFind & ErrorStrings.TRIED_ALL_CASES_END)
        End Function

        ''' <summary>
        ''' Looks up the code from SetupDataFunctions.SetupData.getDefaultCountryCode directly in
        ''' the dictionary, with none of getCountryFromList's translation. A default code that is
        ''' not in the list raises KeyNotFoundException to the caller.
        ''' </summary>
        Friend Shared Function getDefaultCountry() As Country
            If Not countryListLoaded Then
                loadCountries(Constants.ConnectionMode.DATA)
            End If

            Dim defaultCountryCode As String = SetupDataFunctions.SetupData.getDefaultCountryCode()

            Return countryDictionary.Item(defaultCountryCode)
        End Function

        ''' <summary>
        ''' Chooses a source and rebuilds the cache. Unless the SETTING_KEY_MUST_HAVE_ODBC setting
        ''' is True, a product code from 21 to 31 sends the load to loadCountriesByDirectFileAccess
        ''' and returns early. Any other product code, or that setting being True, reads through the
        ''' session's COUNTRY_DATA object. Both paths end in setCountries.
        ''' </summary>
        Friend Shared Sub loadCountries(ByVal connectionMode As Constants.ConnectionMode)
            If Not Settings.getBooleanValue(SETTING_KEY_MUST_HAVE_ODBC) Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadCountriesByDirectFileAccess(sageVersion)
                        Return
                End Select
            End If
            Dim newCountryList As New List(Of Country)

            ' The first GetHandle argument is True for any mode other than DATA. countryCDSet is
            ' typed Object, so MoveFirst, MoveNext, RecordNumber and DataBaseFields are resolved
            ' by late binding at run time.
            Dim countryCDSet As Object = SageAccountsSession.GetHandle(connectionMode <> Constants.ConnectionMode.DATA, False).CreateObject("COUNTRY_DATA")
            countryCDSet.MoveFirst()

            ' The body runs once before MoveNext is first called, reading the record MoveFirst
            ' positioned on. The loop ends when MoveNext returns False.
            Do
                Dim newCountry As New Country
                newCountry.COUNTRY_CODE = countryCDSet.DataBaseFields.Item(Sage3DataIO.SageFieldNames.COUNTRYCODE).Value
                newCountry.COUNTRY_NAME = countryCDSet.DataBaseFields.Item(Sage3DataIO.SageFieldNames.NAME).Value
                newCountry.EU_MEMBER = countryCDSet.DataBaseFields.Item(Sage3DataIO.SageFieldNames.EUMEMBER).Value
                newCountry.VAT_FORMAT = countryCDSet.DataBaseFields.Item(Sage3DataIO.SageFieldNames.VATFORMAT).Value
                newCountry.RecordNumber = countryCDSet.RecordNumber
                If newCountry.COUNTRY_CODE <> String.Empty Then
                    ' Repeated codes are dropped here with warning 55004, so the same check in
                    ' setCountries finds none on this path.
                    If newCountryList.Contains(newCountry, New CountryCodeComparer) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Found an invalid country (" & newCountry.COUNTRY_CODE & ") in list, ignoring it", 55004, 0, 0)
                    Else
                        newCountryList.Add(newCountry)
                    End If
                End If
            Loop Until Not countryCDSet.MoveNext()

            ' Until setCountries swaps in the new collections, finders on other threads still see
            ' the previous cache, or none.
            setCountries(newCountryList)
        End Sub

        ''' <summary>
        ''' Reads every record of COUNTRY.DTA as raw bytes and turns each into a Country, using the
        ''' parser for the given product code, which must be from 21 to 31. Empty codes are dropped
        ''' here, but repeated codes are left for setCountries to remove with warning 55003. Events
        ''' 55000, 55001 and 55002 mark the start and end of the read and the end of decoding.
        ''' </summary>
        Friend Shared Sub loadCountriesByDirectFileAccess(ByVal sageVersion As Integer)
            Dim newCountryList As New List(Of Country)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Getting data from the country file", 55000, 55, 0)

            Dim countryRecords As List(Of Byte()) = RecordFile.OpenRecords("COUNTRY.DTA", Sage50FileLayout.Sage50AccountsDtaFile.COUNTRY, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Finished getting data from the country file", 55001, 55, 0)

            ' rowCount is 1-based so that it can be stored as RecordNumber, and the list index is
            ' rowCount - 1. Example: the third record read gets RecordNumber 3 even when earlier
            ' rows had empty codes and were dropped.
            For rowCount As Integer = 1 To countryRecords.Count

                Dim countryRecord As Byte() = countryRecords(rowCount - 1)
                Dim newCountry As Country = Nothing

                ' Each product code from 21 to 31 has its own parser. Any other value leaves
                ' newCountry as Nothing before the RecordNumber assignment, so callers must keep
                ' to that range, as loadCountries does.
                Select Case sageVersion
                    Case 21
                        newCountry = SageRecordParser3.ParseCountry(countryRecord)
                    Case 22
                        newCountry = RecordParser.ParseCountry(countryRecord)
                    Case 23
                        newCountry = SageRecordParser4.ParseCountry(countryRecord)
                    Case 24
                        newCountry = RecordParsers.ParseCountry(countryRecord)
                    Case 25
                        newCountry = SageRecordParser2.ParseCountry(countryRecord)
                    Case 26
                        newCountry = SageRecordReader.BuildCountry(countryRecord)
                    Case 27
                        newCountry = SageRecordMapper.MapCountry(countryRecord)
                    Case 28
                        newCountry = RecordMapper.ReadCountry(countryRecord)
                    Case 29
                        newCountry = RecordLoader.LoadCountry(countryRecord)
                    Case 30
                        newCountry = SageRecordMapper2.ParseCountry(countryRecord)
                    Case 31
                        newCountry = RecordParser2.ParseCountry(countryRecord)
                End Select

                newCountry.RecordNumber = rowCount
                If newCountry.COUNTRY_CODE <> String.Empty Then
                    newCountryList.Add(newCountry)
                End If

            Next

            setCountries(newCountryList)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Finished decoding country data", 55002, 55, 0)
        End Sub

        ''' <summary>
        ''' Identifies the record by COUNTRY_CODE, the same value that keys countryDictionary.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return COUNTRY_CODE
        End Function
    End Class

End Module
