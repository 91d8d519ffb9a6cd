' Holds version-dependent layout tables and byte helpers for reading and writing fixed-layout data
' file records. Each table method reads the current version code from GetVersionCode when it is
' called. It then maps a file, a record kind, or a field name to an integer. LookupOffset picks
' one of the name tables by a category string, and GetVersionBase supplies a per-version base that
' the versioned tables add on. The helpers move 16-bit, 32-bit and 64-bit values, doubles,
' space-padded fixed-width strings and two date encodings in and out of byte arrays. The two date
' encodings are an OLE Automation double and a 16-bit day count from a module-wide epoch. The
' epoch is set by the module's shared constructor and can be replaced through SetEpoch, and every
' day-count conversion reads it at the moment of the call.
Imports System.Text
Imports AdvantageCommonCode

Partial Friend Module DtaFormat

#Region "public fields"

    ''' <summary>
    ''' Names every data file that GetFileOffset has a branch for. Members take implicit values 0,
    ''' 1, 2 and so on in declaration order, so inserting or reordering a member changes the integer
    ''' that CStr(d) produces in GetFileOffset's error text.
    ''' </summary>
    Friend Enum Sage50AccountsDtaFile As Integer
        ACCESSDATA
        ACCOUNT
        ASTDATA
        ASTCAT
        BANK
        BNKINDEX
        BNKREMDA
        BNKREMIX
        CATEGORY
        CHECK_DATA
        CNTHISDA
        CNTHISIX
        COA
        COMDA
        COMMUNICATION_ADDRESS
        COMMUNICATION_ADDRESS_INDEX
        COUNTRY
        CURRENCY
        DEPARTM
        FINBDG
        FINBDGIX
        FINBDGNOMIX
        FUND
        FUNDIDX
        GDNDATA
        GNDATA
        GNINDEX
        HEADER
        INVINDEX
        INVITEM
        INVOICE
        INVRECIT
        INVRECUR
        NOMINAL
        NOMINDEX
        PCCOSTCD
        PCONTRNS
        PCONTRNX
        PCSTAT
        PCTRANIX
        PCTRANS
        PCTRNAIX
        PCTRNCIX
        PCTRNPIX
        PCTRNPOX
        PCTRNSAX
        PCTRNSIX
        POPRECIT
        POPRECUR
        PRICE
        PRICEIDX
        PRLST
        PRLSTIDX
        PROJIX
        PROJECT
        PUOINDEX
        PUOITEM
        PUORDER
        PURCHASE
        PURCHASEDA_ACCOUNT_INDEX
        PURDA
        PURDAIDX
        PURINDEX
        RECUR
        ''' <summary>
        ''' QUEUE is declared after RECUR, so its implicit value follows RECUR's and not the
        ''' alphabetical neighbours around it.
        ''' </summary>
        QUEUE
        SALDA
        SALDAIDX
        SALES
        SALESDA_ACCOUNT_INDEX
        SALINDEX
        SAOINDEX
        SAORDER
        SAOITEM
        SETUP
        SOPRECIT
        SOPRECUR
        SPLIT
        SPLITIDX
        STKACTIVEIDX
        STKCAT
        STKINDEX
        STKTRANS
        STOCK
        TABLEMETADATA
        USAGE
    End Enum

#End Region

#Region "field lengths"

    ''' <summary>
    ''' Looks up the per-version integer for a data file through a Select on the file nested around
    ''' a Select on the version code. A listed version returns its value, and that value can
    ''' legitimately be 0 (ACCOUNT on 17–20). A version not listed for the file finds no inner
    ''' match, drops out of the outer Select and reaches the FatalException at the end. SPLITIDX and
    ''' STKACTIVEIDX return without checking the version. Example: BANK on version 25 returns 2170,
    ''' and BANK on version 16 throws.
    ''' </summary>
    Friend Function GetFileOffset(d As Sage50AccountsDtaFile) As Integer
        Select Case d
            ' Versions 17–26 share one value, and 27–31 each have their own. Supporting a new
            ' version code means adding a Case to every branch that should accept it; otherwise
            ' the call falls through to the throw.
            Case Sage50AccountsDtaFile.ACCESSDATA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26 : Return 2030
                Case 27 : Return 2558
                Case 28 : Return 2625
                Case 29 : Return 2810
                Case 30 : Return 2924
                Case 31 : Return 3314
            End Select

            ' For 17–20 this returns 0 rather than throwing, so callers get a zero they must
            ' handle themselves; 27–29 and 30–31 each share a value.
            Case Sage50AccountsDtaFile.ACCOUNT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25 : Return 12461
                Case 26 : Return 15461
                Case 27, 28, 29 : Return 20261
                Case 30, 31 : Return 28783
            End Select

            ' The 17–24 and 25–29 groups both return 403; only 30–31 differ, at 425, which is 22
            ' more.
            Case Sage50AccountsDtaFile.ASTDATA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24 : Return 403
                Case 25, 26, 27, 28, 29 : Return 403
                Case 30, 31 : Return 425
            End Select

            ' Same shape as ASTDATA: 94 up to version 29, then 116 for 30–31, again 22 more.
            Case Sage50AccountsDtaFile.ASTCAT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24 : Return 94
                Case 25, 26, 27, 28, 29 : Return 94
                Case 30, 31 : Return 116
            End Select

            ' BANK has a distinct value for almost every version from 21 on; only 17–20 and 25–29
            ' share values.
            Case Sage50AccountsDtaFile.BANK : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 1662
                Case 21 : Return 1678
                Case 22 : Return 1860
                Case 23 : Return 2134
                Case 24 : Return 2148
                Case 25, 26, 27, 28, 29 : Return 2170
                Case 30 : Return 2194
                Case 31 : Return 2226
            End Select

            ' A single value, 13, for every version 17–31; versions outside that range, such as
            ' 16, still throw.
            Case Sage50AccountsDtaFile.BNKINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 13
            End Select

            ' Versions 17–21 get 0 instead of an exception; 22–29 share 745 and 30–31 share 767.
            Case Sage50AccountsDtaFile.BNKREMDA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21 : Return 0
                Case 22, 23, 24, 25, 26, 27, 28, 29 : Return 745
                Case 30, 31 : Return 767
            End Select

            ' Returns 0 for 17–21 and 22 for everything from 22 to 31.
            Case Sage50AccountsDtaFile.BNKREMIX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21 : Return 0
                Case 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 22
            End Select

            ' The step at version 30 is 242 (1054 to 1296), unlike the 22-byte step many other
            ' files show.
            Case Sage50AccountsDtaFile.CATEGORY : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 1054
                Case 30, 31 : Return 1296
            End Select

            Case Sage50AccountsDtaFile.CHECK_DATA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 264
            End Select

            ' Four version groups; the step from 24–29 (956) to 30–31 (978) is 22, matching most
            ' other files.
            Case Sage50AccountsDtaFile.CNTHISDA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 938
                Case 21, 22, 23 : Return 954
                Case 24, 25, 26, 27, 28, 29 : Return 956
                Case 30, 31 : Return 978
            End Select

            Case Sage50AccountsDtaFile.CNTHISIX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 14
            End Select

            ' 112 through version 29 and 134 for 30–31.
            Case Sage50AccountsDtaFile.COA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 112
                Case 30, 31 : Return 134
            End Select

            ' Carries the same four values as the PURDA and SALDA branches (1113, 1129, 1147,
            ' 1169). Each branch is separate, so editing one does not change the others.
            Case Sage50AccountsDtaFile.COMDA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 1113
                Case 21, 22, 23, 24, 25, 26, 27, 28 : Return 1129
                Case 29 : Return 1147
                Case 30, 31 : Return 1169
            End Select

            ' Versions 17–18 and 19–20 differ (35 against 37) before the jump to 53 at 21.
            Case Sage50AccountsDtaFile.COMMUNICATION_ADDRESS : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 35
                Case 19, 20 : Return 37
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 53
                Case 30, 31 : Return 75
            End Select

            Case Sage50AccountsDtaFile.COMMUNICATION_ADDRESS_INDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 18
            End Select

            ' Versions 17–18 return 0 rather than throwing; from 19 on the value is non-zero.
            Case Sage50AccountsDtaFile.COUNTRY : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20 : Return 156
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 172
                Case 30, 31 : Return 194
            End Select

            ' The value drops from 138 to 130 at version 27, so values here do not grow
            ' monotonically with the version.
            Case Sage50AccountsDtaFile.CURRENCY : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26 : Return 138
                Case 27, 28, 29 : Return 130
                Case 30, 31 : Return 152
            End Select

            ' Version 29 alone jumps from 107 to 235; 30–31 then add 22.
            Case Sage50AccountsDtaFile.DEPARTM : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28 : Return 107
                Case 29 : Return 235
                Case 30, 31 : Return 257
            End Select

            ' Three groups: 60, 76 and 98.
            Case Sage50AccountsDtaFile.FINBDG : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 60
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 76
                Case 30, 31 : Return 98
            End Select

            Case Sage50AccountsDtaFile.FINBDGIX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 23
            End Select

            Case Sage50AccountsDtaFile.FINBDGNOMIX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 19
            End Select

            ' FUNDIDX is tested before FUND. Order among distinct enum values does not change the
            ' result, because only one Case can match d.
            Case Sage50AccountsDtaFile.FUNDIDX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            ' Version 21 returns 224, while 22–29 share 352.
            Case Sage50AccountsDtaFile.FUND : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21 : Return 224
                Case 22, 23, 24, 25, 26, 27, 28, 29 : Return 352
                Case 30, 31 : Return 374
            End Select

            ' GDNDATA is 3 below GNDATA at each version: 236/239, 296/299 and 318/321.
            Case Sage50AccountsDtaFile.GDNDATA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : Return 236
                Case 29 : Return 296
                Case 30, 31 : Return 318
            End Select

            Case Sage50AccountsDtaFile.GNDATA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : Return 239
                Case 29 : Return 299
                Case 30, 31 : Return 321
            End Select

            Case Sage50AccountsDtaFile.GNINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 28
            End Select

            ' HEADER is the only branch that accepts version 16. Version 20 (688) is lower than
            ' 18–19 (698), so the values are not ordered by version.
            Case Sage50AccountsDtaFile.HEADER : Select Case SageConnection.GetVersionCode()
                Case 16 : Return 635
                Case 17 : Return 669
                Case 18, 19 : Return 698
                Case 20 : Return 688
                Case 21 : Return 704
                Case 22, 23 : Return 784
                Case 24 : Return 893
                Case 25 : Return 984
                Case 26 : Return 986
                Case 27, 28 : Return 1026
                Case 29 : Return 1028
                Case 30, 31 : Return 1134
            End Select

            ' INVINDEX returns 0 for 17–18 and 12 from 19 on.
            Case Sage50AccountsDtaFile.INVINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 12
            End Select

            ' Same values as INVRECIT, PUOITEM and SAOITEM; POPRECIT and SOPRECIT match these from
            ' version 20 and return 0 for 19.
            Case Sage50AccountsDtaFile.INVITEM : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20 : Return 593
                Case 21, 22 : Return 609
                Case 23, 24, 25, 26, 27, 28 : Return 611
                Case 29 : Return 671
                Case 30, 31 : Return 693
            End Select

            ' Same table as SAORDER. PUORDER shares the values from 21 on but returns 0 for 19–20,
            ' where these return 1985 and 1979.
            Case Sage50AccountsDtaFile.INVOICE : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19 : Return 1985
                Case 20 : Return 1979
                Case 21, 22 : Return 2090
                Case 23 : Return 2092
                Case 24 : Return 2220
                Case 25 : Return 2259
                Case 26, 27 : Return 2261
                Case 28 : Return 2401
                Case 29 : Return 2512
                Case 30, 31 : Return 2576
            End Select

            Case Sage50AccountsDtaFile.INVRECIT : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20 : Return 593
                Case 21, 22 : Return 609
                Case 23, 24, 25, 26, 27, 28 : Return 611
                Case 29 : Return 671
                Case 30, 31 : Return 693
            End Select

            ' Version 23 sits alone at 1180, between the 21–22 value (1080) and the 24–28 value
            ' (1440).
            Case Sage50AccountsDtaFile.NOMINAL : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 1064
                Case 21, 22 : Return 1080
                Case 23 : Return 1180
                Case 24, 25, 26, 27, 28 : Return 1440
                Case 29 : Return 1533
                Case 30, 31 : Return 1555
            End Select

            ' A single value, 13, for every version 17–31.
            Case Sage50AccountsDtaFile.NOMINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 13
            End Select

            Case Sage50AccountsDtaFile.PCCOSTCD : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 111
                Case 30, 31 : Return 133
            End Select

            ' This branch has no Case for 17–20, so those versions throw here instead of returning
            ' 0 as PCSTAT does.
            Case Sage50AccountsDtaFile.PCONTRNS : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 373
                Case 30, 31 : Return 395
            End Select

            ' Each of the index entries from PCONTRNX to PCTRNSIX returns 8 for 21–31 and throws
            ' for any earlier version.
            Case Sage50AccountsDtaFile.PCONTRNX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            ' Version 21 has its own value (90); 22–29 share 154.
            Case Sage50AccountsDtaFile.PCSTAT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21 : Return 90
                Case 22, 23, 24, 25, 26, 27, 28, 29 : Return 154
                Case 30, 31 : Return 176
            End Select

            Case Sage50AccountsDtaFile.PCTRANIX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            ' No Case below 21, so 17–20 throw; 21–29 give 131 and 30–31 give 153.
            Case Sage50AccountsDtaFile.PCTRANS : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 131
                Case 30, 31 : Return 153
            End Select

            Case Sage50AccountsDtaFile.PCTRNAIX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            Case Sage50AccountsDtaFile.PCTRNCIX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            Case Sage50AccountsDtaFile.PCTRNPIX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            Case Sage50AccountsDtaFile.PCTRNPOX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            Case Sage50AccountsDtaFile.PCTRNSAX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            Case Sage50AccountsDtaFile.PCTRNSIX : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 8
            End Select

            ' Returns 0 for 17–19 and 593 from version 20, one version later than INVRECIT.
            Case Sage50AccountsDtaFile.POPRECIT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19 : Return 0
                Case 20 : Return 593
                Case 21, 22 : Return 609
                Case 23, 24, 25, 26, 27, 28 : Return 611
                Case 29 : Return 671
                Case 30, 31 : Return 693
            End Select

            ' 136, then 152 from version 21, then 174 for 30–31.
            Case Sage50AccountsDtaFile.PRICE : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 136
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 152
                Case 30, 31 : Return 174
            End Select

            Case Sage50AccountsDtaFile.PRICEIDX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 44
            End Select

            ' 0 for 17–20, 369 for 21–29 and 391 for 30–31.
            Case Sage50AccountsDtaFile.PRLST : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 369
                Case 30, 31 : Return 391
            End Select

            Case Sage50AccountsDtaFile.PRLSTIDX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 14
            End Select

            Case Sage50AccountsDtaFile.PROJIX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 17
            End Select

            ' Version 21 (1299) differs from 22–29 (1427) by 128.
            Case Sage50AccountsDtaFile.PROJECT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 1283
                Case 21 : Return 1299
                Case 22, 23, 24, 25, 26, 27, 28, 29 : Return 1427
                Case 30, 31 : Return 1449
            End Select

            Case Sage50AccountsDtaFile.PUOINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 12
            End Select

            Case Sage50AccountsDtaFile.PUOITEM : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20 : Return 593
                Case 21, 22 : Return 609
                Case 23, 24, 25, 26, 27, 28 : Return 611
                Case 29 : Return 671
                Case 30, 31 : Return 693
            End Select

            ' PUORDER returns 0 for 17–20, where INVOICE and SAORDER already return values for
            ' 19–20.
            Case Sage50AccountsDtaFile.PUORDER : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22 : Return 2090
                Case 23 : Return 2092
                Case 24 : Return 2220
                Case 25 : Return 2259
                Case 26, 27 : Return 2261
                Case 28 : Return 2401
                Case 29 : Return 2512
                Case 30, 31 : Return 2576
            End Select

            ' Identical version-by-version to the SALES branch; 29 jumps by 896 from 5374 to 6270.
            Case Sage50AccountsDtaFile.PURCHASE : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 3683
                Case 19 : Return 4195
                Case 20 : Return 4262
                Case 21 : Return 4279
                Case 22 : Return 4420
                Case 23 : Return 4819
                Case 24 : Return 5196
                Case 25, 26, 27, 28 : Return 5374
                Case 29 : Return 6270
                Case 30, 31 : Return 6312
            End Select

            Case Sage50AccountsDtaFile.PURCHASEDA_ACCOUNT_INDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 13
            End Select

            Case Sage50AccountsDtaFile.PURDA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 1113
                Case 21, 22, 23, 24, 25, 26, 27, 28 : Return 1129
                Case 29 : Return 1147
                Case 30, 31 : Return 1169
            End Select

            Case Sage50AccountsDtaFile.PURDAIDX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 17
            End Select

            Case Sage50AccountsDtaFile.PURINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 13
            End Select

            ' 30–31 rise by 63 (187 to 250) rather than by 22.
            Case Sage50AccountsDtaFile.QUEUE : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 100
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 187
                Case 30, 31 : Return 250
            End Select

            ' 0 for 17–20, 227 for 21–29 and 249 for 30–31.
            Case Sage50AccountsDtaFile.RECUR : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 227
                Case 30, 31 : Return 249
            End Select

            Case Sage50AccountsDtaFile.SALDA : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 1113
                Case 21, 22, 23, 24, 25, 26, 27, 28 : Return 1129
                Case 29 : Return 1147
                Case 30, 31 : Return 1169
            End Select

            Case Sage50AccountsDtaFile.SALDAIDX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 17
            End Select

            ' Same values as PURCHASE for every listed version.
            Case Sage50AccountsDtaFile.SALES : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 3683
                Case 19 : Return 4195
                Case 20 : Return 4262
                Case 21 : Return 4279
                Case 22 : Return 4420
                Case 23 : Return 4819
                Case 24 : Return 5196
                Case 25, 26, 27, 28 : Return 5374
                Case 29 : Return 6270
                Case 30, 31 : Return 6312
            End Select

            Case Sage50AccountsDtaFile.SALESDA_ACCOUNT_INDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 13
            End Select

            Case Sage50AccountsDtaFile.SALINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 13
            End Select

            Case Sage50AccountsDtaFile.SAOINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 12
            End Select

            ' Same values as INVOICE, including 19 (1985) and 20 (1979).
            Case Sage50AccountsDtaFile.SAORDER : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19 : Return 1985
                Case 20 : Return 1979
                Case 21, 22 : Return 2090
                Case 23 : Return 2092
                Case 24 : Return 2220
                Case 25 : Return 2259
                Case 26, 27 : Return 2261
                Case 28 : Return 2401
                Case 29 : Return 2512
                Case 30, 31 : Return 2576
            End Select

            Case Sage50AccountsDtaFile.SAOITEM : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20 : Return 593
                Case 21, 22 : Return 609
                Case 23, 24, 25, 26, 27, 28 : Return 611
                Case 29 : Return 671
                Case 30, 31 : Return 693
            End Select

            ' Every version from 21 to 31 has its own value, and version 31 (33078) is lower than
            ' version 30 (33501).
            Case Sage50AccountsDtaFile.SETUP : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21 : Return 20985
                Case 22 : Return 21426
                Case 23 : Return 21481
                Case 24 : Return 22399
                Case 25 : Return 22817
                Case 26 : Return 22836
                Case 27 : Return 23618
                Case 28 : Return 24654
                Case 29 : Return 32606
                Case 30 : Return 33501
                Case 31 : Return 33078
            End Select

            Case Sage50AccountsDtaFile.SOPRECIT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19 : Return 0
                Case 20 : Return 593
                Case 21, 22 : Return 609
                Case 23, 24, 25, 26, 27, 28 : Return 611
                Case 29 : Return 671
                Case 30, 31 : Return 693
            End Select

            ' 30–31 step by 29 (611 to 640) rather than 22.
            Case Sage50AccountsDtaFile.SPLIT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21 : Return 475
                Case 22 : Return 513
                Case 23 : Return 539
                Case 24, 25, 26, 27, 28 : Return 609
                Case 29 : Return 611
                Case 30, 31 : Return 640
            End Select

            ' Returns 8 for any version code, including ones that other branches reject.
            Case Sage50AccountsDtaFile.SPLITIDX : Return 8
            ' Returns 35 with no version check; STKINDEX gives the same 35 but only for 17–31.
            Case Sage50AccountsDtaFile.STKACTIVEIDX : Return 35

            Case Sage50AccountsDtaFile.STKCAT : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 64
                Case 30, 31 : Return 86
            End Select

            Case Sage50AccountsDtaFile.STKINDEX : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 35
            End Select

            ' Version 21 gives 292, and 22–29 share 356.
            Case Sage50AccountsDtaFile.STKTRANS : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21 : Return 292
                Case 22, 23, 24, 25, 26, 27, 28, 29 : Return 356
                Case 30, 31 : Return 378
            End Select

            ' 0 for 17–18; from 19 on, the values grow with each listed group, ending at 5883 for
            ' 30–31.
            Case Sage50AccountsDtaFile.STOCK : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 0
                Case 19, 20 : Return 5412
                Case 21 : Return 5429
                Case 22 : Return 5557
                Case 23 : Return 5562
                Case 24, 25, 26, 27, 28 : Return 5757
                Case 29 : Return 5861
                Case 30, 31 : Return 5883
            End Select

            ' No Case below 21, so those versions throw.
            Case Sage50AccountsDtaFile.TABLEMETADATA : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 109
                Case 30, 31 : Return 131
            End Select

            ' The three recurring-document files share one branch and so always get the same
            ' value. Giving one its own table means removing it from this list, because the first
            ' Case that matches d wins.
            Case Sage50AccountsDtaFile.INVRECUR, Sage50AccountsDtaFile.POPRECUR, Sage50AccountsDtaFile.SOPRECUR : Select Case SageConnection.GetVersionCode()
                Case 17 : Return 2086
                Case 18, 19 : Return 2109
                Case 20 : Return 2103
                Case 21, 22 : Return 2230
                Case 23 : Return 2232
                Case 24 : Return 2360
                Case 25 : Return 2399
                Case 26, 27 : Return 2401
                Case 28 : Return 2541
                Case 29 : Return 2652
                Case 30, 31 : Return 2738
            End Select

            ' Only 21–31 are listed; 17–20 throw.
            Case Sage50AccountsDtaFile.USAGE : Select Case SageConnection.GetVersionCode()
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29 : Return 358
                Case 30, 31 : Return 380
            End Select

        End Select

        ' Reached whenever no branch returned. That happens when the version is not listed for
        ' that file, or when d holds an integer that matches no member. The version code is
        ' fetched again here to build the message.
        Throw New FatalException("Timestamp.fieldLength: Tried to get field length of " & [Enum].Parse(GetType(Sage50AccountsDtaFile), CStr(d)) & ", version " & SageConnection.GetVersionCode() & " is not supported.")
    End Function

    ''' <summary>
    ''' Maps a RecordKind to a per-version integer with the same nested Select pattern as
    ''' GetFileOffset, and it throws for any unlisted pairing. Example: Kind3 on version 22 returns
    ''' 4245. Kind3 and Kind48 return identical values. Kind4/Kind8 (82), Kind5/Kind9 (143) and
    ''' Kind6/Kind10 (832) also pair up.
    ''' </summary>
    Friend Function GetRecordKindOffset(kind As RecordKind) As Integer
        Select Case kind
            ' 17–26 share 1077; version 27 is lower at 1069, and 29–31 share 1149.
            Case RecordKind.Kind0 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26 : Return 1077
                Case 27 : Return 1069
                Case 28 : Return 1100
                Case 29, 30, 31 : Return 1149
            End Select

            Case RecordKind.Kind1 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 41
            End Select

            Case RecordKind.Kind2 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 342
            End Select

            ' Version 21 (4104) is 3 lower than version 20 (4107); versions 30 and 31 share 6107.
            Case RecordKind.Kind3 : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 3528
                Case 19 : Return 4040
                Case 20 : Return 4107
                Case 21 : Return 4104
                Case 22 : Return 4245
                Case 23 : Return 4636
                Case 24 : Return 5013
                Case 25, 26, 27, 28 : Return 5191
                Case 29 : Return 6087
                Case 30, 31 : Return 6107
            End Select

            Case RecordKind.Kind4 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 82
            End Select

            Case RecordKind.Kind5 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 143
            End Select

            Case RecordKind.Kind6 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 832
            End Select

            Case RecordKind.Kind7 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 68
            End Select

            Case RecordKind.Kind8 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 82
            End Select

            Case RecordKind.Kind9 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 143
            End Select

            Case RecordKind.Kind10 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 832
            End Select

            ' Every value here is exactly 344 less than Kind3 for the same version. For example,
            ' version 24 gives 5013 − 344 = 4669.
            Case RecordKind.Kind47 : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 3184
                Case 19 : Return 3696
                Case 20 : Return 3763
                Case 21 : Return 3760
                Case 22 : Return 3901
                Case 23 : Return 4292
                Case 24 : Return 4669
                Case 25, 26, 27, 28 : Return 4847
                Case 29 : Return 5743
                Case 30, 31 : Return 5763
            End Select

            Case RecordKind.Kind48 : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 3528
                Case 19 : Return 4040
                Case 20 : Return 4107
                Case 21 : Return 4104
                Case 22 : Return 4245
                Case 23 : Return 4636
                Case 24 : Return 5013
                Case 25, 26, 27, 28 : Return 5191
                Case 29 : Return 6087
                Case 30, 31 : Return 6107
            End Select

            ' Matches Kind48 through version 20. From 21 it is larger: by 150 at 21–22 (4104 to
            ' 4254) and by 158 from 23 on (4636 to 4794).
            Case RecordKind.Kind49 : Select Case SageConnection.GetVersionCode()
                Case 17, 18 : Return 3528
                Case 19 : Return 4040
                Case 20 : Return 4107
                Case 21 : Return 4254
                Case 22 : Return 4395
                Case 23 : Return 4794
                Case 24 : Return 5171
                Case 25, 26, 27, 28 : Return 5349
                Case 29 : Return 6245
                Case 30, 31 : Return 6265
            End Select

            Case RecordKind.Kind56 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 97
            End Select

            ' Returns 0 for 17–20, 380 for 21–28 and 440 from 29.
            Case RecordKind.Kind57 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28 : Return 380
                Case 29, 30, 31 : Return 440
            End Select

            ' Returns 0 for 17–20 instead of throwing, like Kind57 and Kind59.
            Case RecordKind.Kind58 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 5
            End Select

            Case RecordKind.Kind59 : Select Case SageConnection.GetVersionCode()
                Case 17, 18, 19, 20 : Return 0
                Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : Return 14
            End Select

        End Select

        ' The message is built from a resource string, the kind converted by CStr, and the
        ' version. It is only reached when no Case returned.
        Throw New FatalException(ResourceStrings.GetString(-96009071) & CStr(kind) & ", version " & CStr(SageConnection.GetVersionCode()) & " is not supported.")
    End Function

#End Region

#Region "private fields"

    ''' <summary>
    ''' Base date for the 16-bit day-count encoding used by ReadDate and WriteDate. It is
    ''' module-level, so there is one value shared by all callers in the process.
    ''' </summary>
    Private sage50BdeDateEpoch As DateTime
#End Region

    ''' <summary>
    ''' A module's Sub New is its shared constructor. It runs once, before any member of the module
    ''' is first used, so GetEpoch returns this default until SetEpoch replaces it.
    ''' </summary>
    Sub New()
        SetEpoch(New DateTime(1969, 12, 31, 0, 0, 0))
    End Sub

#Region "public methods"

    ''' <summary>
    ''' Read on every call to AddDaysToEpoch and ToDaysSinceEpoch, so day counts always use the
    ''' epoch current at that moment.
    ''' </summary>
    Friend Function GetEpoch() As DateTime
        Return sage50BdeDateEpoch
    End Function

    ''' <summary>
    ''' Replaces the epoch for every caller in the process. Day counts stored under the old epoch
    ''' decode to different dates afterwards; moving the epoch one day later shifts every ReadDate
    ''' result one day later.
    ''' </summary>
    Friend Sub SetEpoch(value As DateTime)
        sage50BdeDateEpoch = value
    End Sub

    ''' <summary>
    ''' Maps a field name to a fixed position. Within each name, the two version groups carry the
    ''' same value, so for versions 17–31 the result depends only on the name. An unknown name, or a
    ''' version outside 17–31, leaves offset at its default 0.
    ''' </summary>
    Friend Function GetOffsetByName(name As String) As Integer
        Dim offset As Integer
        Select Case name
            ' Each Case fetches its string from ResourceStrings when reached, and the Cases are
            ' tried top to bottom until one equals name. Names are therefore matched against
            ' resource text, not literals.
            Case ResourceStrings.GetString(-96009086)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 236
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 236
                End Select
            Case ResourceStrings.GetString(-96008331)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 321
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 321
                End Select
            Case ResourceStrings.GetString(-96008346)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 204
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 204
                End Select
            Case ResourceStrings.GetString(-96008360)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 337
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 337
                End Select
            Case ResourceStrings.GetString(-96008372)
                Select Case SageConnection.GetVersionCode()
                    ' This entry is written as one 17–31 group instead of two, with the same
                    ' outcome as the split groups around it.
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 208
                End Select
            Case ResourceStrings.GetString(-96008387)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 216
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 216
                End Select
            Case ResourceStrings.GetString(-96008432)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 224
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 224
                End Select
            Case ResourceStrings.GetString(-96008448)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 212
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 212
                End Select
            Case ResourceStrings.GetString(-96008206)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 113
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 113
                End Select
            Case ResourceStrings.GetString(-96008222)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 220
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 220
                End Select
            Case ResourceStrings.GetString(-96008235)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 228
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 228
                End Select
            Case ResourceStrings.GetString(-96008251)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 168
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 168
                End Select
            Case ResourceStrings.GetString(-96008265)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 192
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 192
                End Select
            Case ResourceStrings.GetString(-96008303)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 160
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 160
                End Select
            Case ResourceStrings.GetString(-96008318)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 152
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 152
                End Select
            Case ResourceStrings.GetString(-96008589)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 184
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 184
                End Select
            Case ResourceStrings.GetString(-96008596)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 176
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 176
                End Select
        End Select
        ' 0 is indistinguishable from a real position of 0, so callers cannot tell an unmatched
        ' name from a genuine zero.
        Return offset
    End Function

    ''' <summary>
    ''' A second name-to-position table with the same fall-back to 0. Three keys also appear in
    ''' GetOffsetByName with other values. For example, -96008251 gives 135 here but 168 there, so
    ''' the table chosen decides the position for the same name.
    ''' </summary>
    Friend Function GetSecondaryOffsetByName(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96008635)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 187
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 187
                End Select
            Case ResourceStrings.GetString(-96008649)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 175
                End Select
            Case ResourceStrings.GetString(-96008661)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 191
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 191
                End Select
            Case ResourceStrings.GetString(-96008676)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 195
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 195
                End Select
            Case ResourceStrings.GetString(-96008689)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 179
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 179
                End Select
            Case ResourceStrings.GetString(-96008480)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 171
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 171
                End Select
            Case ResourceStrings.GetString(-96008494)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 199
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 199
                End Select
            Case ResourceStrings.GetString(-96008507)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 183
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 183
                End Select
            Case ResourceStrings.GetString(-96008522)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 277
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 277
                End Select
            ' Here this key gives 135, 33 lower than GetOffsetByName's 168; the next key
            ' (-96008265) is likewise 159 here against 192 there.
            Case ResourceStrings.GetString(-96008251)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 135
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 135
                End Select
            Case ResourceStrings.GetString(-96008265)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 159
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 159
                End Select
            ' 104 here against 113 in GetOffsetByName for the same key.
            Case ResourceStrings.GetString(-96008206)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 104
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 104
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' A third name table, with five keys and values between 156 and 172, identical for all
    ''' versions 17–31; any other name returns 0.
    ''' </summary>
    Friend Function GetTertiaryOffsetByName(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96008536)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 156
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 156
                End Select
            Case ResourceStrings.GetString(-96008551)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 168
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 168
                End Select
            Case ResourceStrings.GetString(-96008566)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 172
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 172
                End Select
            Case ResourceStrings.GetString(-96009861)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 160
                End Select
            Case ResourceStrings.GetString(-96009904)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 164
                    Case 25, 26, 27, 28, 29, 30, 31 : offset = 164
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Adds the per-version base from GetVersionBase for four of its six keys. Example: version 29
    ''' gives a base of 5735, so the second key returns 356 + 5735 = 6091, the third 6095 and the
    ''' sixth 6217. For versions 17–24 the base is 0, so the first key returns 0, the same as an
    ''' unknown name.
    ''' </summary>
    Friend Function GetVersionedOffset(name As String) As Integer
        Dim offset As Integer
        ' The base is computed before the name is matched, so GetVersionBase runs even when the
        ' name matches nothing.
        Dim baseOffset As Integer = GetVersionBase(SageConnection.GetVersionCode())
        Select Case name
            Case ResourceStrings.GetString(-96009917)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = baseOffset
                End Select
            Case ResourceStrings.GetString(-96009935)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 356 + baseOffset
                End Select
            Case ResourceStrings.GetString(-96009948)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 360 + baseOffset
                End Select
            ' These two keys use fixed per-version values and ignore baseOffset. Version 30
            ' therefore returns 6103 here regardless of GetVersionBase.
            Case ResourceStrings.GetString(-96009962)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 5009
                    Case 25, 26, 27, 28 : offset = 5187
                    Case 29 : offset = 6083
                    Case 30, 31 : offset = 6103
                End Select
            Case ResourceStrings.GetString(-96009975)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : offset = 5179
                    Case 29 : offset = 6075
                    Case 30, 31 : offset = 6095
                End Select
            ' This sixth key exists only in this method; GetVersionedOffsetSimple has no Case for
            ' it and returns 0.
            Case ResourceStrings.GetString(-96009734)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = baseOffset + 482
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Same five keys and values as the first five in GetVersionedOffset; the sixth key falls
    ''' through to 0 here.
    ''' </summary>
    Friend Function GetVersionedOffsetSimple(name As String) As Integer
        Dim offset As Integer
        Dim baseOffset As Integer = GetVersionBase(SageConnection.GetVersionCode())
        Select Case name
            Case ResourceStrings.GetString(-96009917)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = baseOffset
                End Select
            Case ResourceStrings.GetString(-96009935)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 356 + baseOffset
                End Select
            Case ResourceStrings.GetString(-96009948)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 360 + baseOffset
                End Select
            Case ResourceStrings.GetString(-96009962)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24 : offset = 5009
                    Case 25, 26, 27, 28 : offset = 5187
                    Case 29 : offset = 6083
                    Case 30, 31 : offset = 6103
                End Select
            Case ResourceStrings.GetString(-96009975)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : offset = 5179
                    Case 29 : offset = 6075
                    Case 30, 31 : offset = 6095
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Two keys shared with GetOffsetByName and GetAmountOffset, each moved by 93 from version 29
    ''' (1387 to 1480 and 1391 to 1484).
    ''' </summary>
    Friend Function GetLedgerOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96008346)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : offset = 1387
                    Case 29, 30, 31 : offset = 1480
                End Select
            Case ResourceStrings.GetString(-96008372)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : offset = 1391
                    Case 29, 30, 31 : offset = 1484
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Three keys with one value each across 17–31 (1230, 1172, 1180); anything else yields 0.
    ''' </summary>
    Friend Function GetBalanceOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96009769)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1230
                End Select
            Case ResourceStrings.GetString(-96009783)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1172
                End Select
            Case ResourceStrings.GetString(-96009798)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1180
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Five keys with fixed values for 17–31. Four of them lie 4 or 8 apart (1785, 1793, 1797,
    ''' 1801), and the fifth is 1164.
    ''' </summary>
    Friend Function GetAmountOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96008346)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1797
                End Select
            Case ResourceStrings.GetString(-96009813)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1164
                End Select
            Case ResourceStrings.GetString(-96008372)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1801
                End Select
            Case ResourceStrings.GetString(-96008448)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1793
                End Select
            Case ResourceStrings.GetString(-96009855)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 1785
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Returns 69 for its one recognised name on versions 17–31, and 0 for anything else.
    ''' </summary>
    Friend Function GetFlagOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010126)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 69
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Keyed on the same resource string as GetFlagOffset and returns the same 69; LookupOffset
    ''' reaches the two through different categories.
    ''' </summary>
    Friend Function GetFlagOffsetAlt(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010126)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 69
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Returns 27 for its one key. GetCodeOffsetAlt returns 23 for the same key, so which category
    ''' a caller passes to LookupOffset changes the position by 4.
    ''' </summary>
    Friend Function GetCodeOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 27
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Same key as GetCodeOffset but returns 23.
    ''' </summary>
    Friend Function GetCodeOffsetAlt(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 23
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' The first key maps to 0, the same value an unknown name gets. The second moves from 153 to
    ''' 257 at version 29, a step of 104.
    ''' </summary>
    Friend Function GetOrderOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 0
                End Select
            Case ResourceStrings.GetString(-96010156)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28 : offset = 153
                    Case 29, 30, 31 : offset = 257
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Every path returns 0: the one recognised key maps to 0, and any other name leaves the
    ''' default. GetStatusOffsetAlt, GetKeyOffset and GetKeyOffsetAlt behave the same way.
    ''' </summary>
    Friend Function GetStatusOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 0
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Same single key and same 0 result as GetStatusOffset.
    ''' </summary>
    Friend Function GetStatusOffsetAlt(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 0
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Same single key and result 0 as the status methods.
    ''' </summary>
    Friend Function GetKeyOffset(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 0
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Same single key and result 0 as GetKeyOffset.
    ''' </summary>
    Friend Function GetKeyOffsetAlt(name As String) As Integer
        Dim offset As Integer
        Select Case name
            Case ResourceStrings.GetString(-96010141)
                Select Case SageConnection.GetVersionCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31 : offset = 0
                End Select
        End Select
        Return offset
    End Function

    ''' <summary>
    ''' Writes exactly length bytes at offset, padding with spaces or truncating through
    ''' EncodeFixedAscii. The buffer is not resized, so offset + length beyond its end raises
    ''' IndexOutOfRangeException after the bytes before that point have been written.
    ''' </summary>
    Friend Sub WriteFixedString(ByRef buffer As Byte(), text As String, offset As Integer, length As Integer)
        Dim bytes As Byte() = EncodeFixedAscii(text, length)
        For i As Integer = 0 To bytes.Length - 1
            buffer(i + offset) = bytes(i)
        Next i
    End Sub

    ''' <summary>
    ''' Stores the value little-endian regardless of host byte order. Example: 0x1234 writes 0x34 at
    ''' offset and 0x12 at offset + 1.
    ''' </summary>
    Friend Sub WriteUInt16(ByRef buffer As Byte(), value As UShort, offset As Integer)
        buffer(offset) = Convert.ToByte(value And 255)
        buffer(offset + 1) = Convert.ToByte((value >> 8) And 255)
    End Sub

    ''' <summary>
    ''' Little-endian. The right shift on Integer is arithmetic, but And 255 keeps each part in
    ''' 0–255, so negative values convert cleanly. For example, −1 writes four 0xFF bytes.
    ''' </summary>
    Friend Sub WriteInt32(ByRef buffer As Byte(), value As Integer, offset As Integer)
        buffer(offset) = Convert.ToByte(value And 255)
        buffer(offset + 1) = Convert.ToByte((value >> 8) And 255)
        buffer(offset + 2) = Convert.ToByte((value >> 16) And 255)
        buffer(offset + 3) = Convert.ToByte((value >> 24) And 255)
    End Sub

    ''' <summary>
    ''' Writes the IEEE 754 bit pattern least significant byte first. NaN is stored as it is, but
    ''' ReadDouble turns NaN into 0.0 on the way back.
    ''' </summary>
    Friend Sub WriteDouble(ByRef buffer As Byte(), value As Double, offset As Integer)
        Dim bits As Long = BitConverter.DoubleToInt64Bits(value)
        buffer(offset) = Convert.ToByte(bits And 255L)
        buffer(offset + 1) = Convert.ToByte((bits >> 8) And 255L)
        buffer(offset + 2) = Convert.ToByte((bits >> 16) And 255L)
        buffer(offset + 3) = Convert.ToByte((bits >> 24) And 255L)
        buffer(offset + 4) = Convert.ToByte((bits >> 32) And 255L)
        buffer(offset + 5) = Convert.ToByte((bits >> 40) And 255L)
        buffer(offset + 6) = Convert.ToByte((bits >> 48) And 255L)
        buffer(offset + 7) = Convert.ToByte((bits >> 56) And 255L)
    End Sub

    Friend Sub WriteDate(ByRef buffer As Byte(), value As DateTime, offset As Integer)
        ' This goes through ToDaysSinceEpoch, so the time of day is dropped from the day count,
        ' and out-of-range dates are written as 0.
        Dim days As UShort = ToDaysSinceEpoch(value)
        WriteUInt16(buffer, days, offset)
    End Sub

    ''' <summary>
    ''' Stores the OLE Automation double. DateTime.MinValue converts to 0.0, which ReadOADate reads
    ''' back as the OLE Automation base date, not MinValue.
    ''' </summary>
    Friend Sub WriteOADate(ByRef buffer As Byte(), value As DateTime, offset As Integer)
        Dim oaDate As Double = value.ToOADate()
        WriteDouble(buffer, oaDate, offset)
    End Sub

    ''' <summary>
    ''' Checks that two bytes fit before reading and throws a plain Exception naming the offset and
    ''' buffer length. A negative offset passes this check and is rejected by BitConverter instead.
    ''' </summary>
    Friend Function ReadUInt16(buffer As Byte(), offset As Integer) As UShort
        If buffer.Length < offset + 2 Then
            Throw New Exception(ResourceStrings.GetString(-96010165) & CStr(offset) & ResourceStrings.GetString(-96010001) & CStr(buffer.Length) & ResourceStrings.GetString(-96010042))
        End If
        ' BitConverter uses the host's byte order. On a little-endian host this matches what
        ' WriteUInt16 writes.
        Return BitConverter.ToUInt16(buffer, offset)
    End Function

    ''' <summary>
    ''' Same bounds check as ReadUInt16, but the two bytes are interpreted as signed, so 0xFF 0xFF
    ''' reads as −1.
    ''' </summary>
    Friend Function ReadInt16(buffer As Byte(), offset As Integer) As Short
        If buffer.Length < offset + 2 Then
            Throw New Exception(ResourceStrings.GetString(-96010055) & CStr(offset) & ResourceStrings.GetString(-96010001) & CStr(buffer.Length) & ResourceStrings.GetString(-96010042))
        End If
        Return BitConverter.ToInt16(buffer, offset)
    End Function

    ''' <summary>
    ''' Requires four bytes from offset; the message uses the same resource pieces as the other
    ''' readers.
    ''' </summary>
    Friend Function ReadInt32(buffer As Byte(), offset As Integer) As Integer
        If buffer.Length < offset + 4 Then
            Throw New Exception(ResourceStrings.GetString(-96009380) & CStr(offset) & ResourceStrings.GetString(-96010001) & CStr(buffer.Length) & ResourceStrings.GetString(-96010042))
        End If
        Return BitConverter.ToInt32(buffer, offset)
    End Function

    ''' <summary>
    ''' Requires eight bytes from offset. Unlike ReadDouble, this path checks bounds first and
    ''' throws its own message.
    ''' </summary>
    Friend Function ReadUInt64(buffer As Byte(), offset As Integer) As ULong
        If buffer.Length < offset + 8 Then
            Throw New Exception(ResourceStrings.GetString(-96009246) & CStr(offset) & ResourceStrings.GetString(-96010001) & CStr(buffer.Length) & ResourceStrings.GetString(-96010042))
        End If
        Return BitConverter.ToUInt64(buffer, offset)
    End Function

    ''' <summary>
    ''' Same little-endian layout as WriteInt32, returned as a new array. Example: 258 gives {2, 1,
    ''' 0, 0}.
    ''' </summary>
    Friend Function Int32ToBytes(value As Integer) As Byte()
        Return New Byte() {Convert.ToByte(value And 255), Convert.ToByte((value >> 8) And 255), Convert.ToByte((value >> 16) And 255), Convert.ToByte((value >> 24) And 255)}
    End Function

    ''' <summary>
    ''' Produces exactly length bytes. Length 0 gives an empty array, and a negative length makes
    ''' Space throw. A Nothing text concatenates as an empty string, so the result is all spaces.
    ''' </summary>
    Friend Function EncodeFixedAscii(text As String, length As Integer) As Byte()
        ' Appending length spaces and then cutting to length both pads and truncates. For example,
        ' "AB" with length 4 becomes "AB  ", giving bytes 65, 66, 32, 32, and "ABCDE" with length
        ' 3 becomes "ABC".
        Dim padded As String = (text & Space(length)).Substring(0, length)
        Dim bytes As Byte() = New Byte(length - 1) {}
        For i As Integer = 0 To length - 1
            ' Asc uses the current ANSI code page. Any character whose Asc value falls outside
            ' 0–255 makes Convert.ToByte throw OverflowException.
            bytes(i) = Convert.ToByte(Asc(padded(i)))
        Next i
        Return bytes
    End Function

    ''' <summary>
    ''' Compares lengths first, then each byte in order, and stops at the first difference. Two
    ''' empty arrays compare equal, and a Nothing argument raises NullReferenceException.
    ''' </summary>
    Friend Function BytesEqual(first As Byte(), second As Byte()) As Boolean
        If first.Length <> second.Length Then
            Return False
        End If
        For i As Integer = 0 To first.Length - 1
            If first(i) <> second(i) Then
                Return False
            End If
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Zero-fills count bytes from offset through FillBytes.
    ''' </summary>
    Friend Sub ClearBytes(ByRef buffer As Byte(), offset As Integer, count As Integer)
        FillBytes(buffer, offset, count, 0)
    End Sub

    ''' <summary>
    ''' A count of zero or less leaves the buffer unchanged. Writing past the end raises
    ''' IndexOutOfRangeException after the earlier bytes are set.
    ''' </summary>
    Friend Sub FillBytes(ByRef buffer As Byte(), offset As Integer, count As Integer, value As Byte)
        For i As Integer = 0 To count - 1
            buffer(i + offset) = value
        Next i
    End Sub

    ''' <summary>
    ''' Decodes count bytes as Windows-1252 and then removes every occurrence of one resource string
    ''' from the text. The result can therefore be shorter than count characters.
    ''' </summary>
    Friend Function ReadCp1252String(buffer As Byte(), offset As Integer, count As Integer) As String
        Return Encoding.GetEncoding(1252).GetString(buffer, offset, count).Replace(ResourceStrings.GetString(-96009337), String.Empty)
    End Function

    ''' <summary>
    ''' No bounds pre-check: fewer than eight bytes from offset lets BitConverter throw. NaN is
    ''' turned into 0.0, while infinities are returned unchanged.
    ''' </summary>
    Friend Function ReadDouble(buffer As Byte(), offset As Integer) As Double
        Dim value As Double = BitConverter.ToDouble(buffer, offset)
        If Double.IsNaN(value) Then
            value = 0.0
        End If
        Return value
    End Function

    ''' <summary>
    ''' Any exception becomes DateTime.MinValue. That covers a double outside the OLE Automation
    ''' range as well as a buffer too short for eight bytes.
    ''' </summary>
    Friend Function ReadOADate(buffer As Byte(), offset As Integer) As DateTime
        Dim value As DateTime
        Try
            value = DateTime.FromOADate(BitConverter.ToDouble(buffer, offset))
        Catch ex As Exception
            value = DateTime.MinValue
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Decodes a 16-bit day count against the current epoch. A value written by WriteDate comes
    ''' back at midnight on the epoch plus that many days.
    ''' </summary>
    Friend Function ReadDate(buffer As Byte(), offset As Integer) As DateTime
        Return AddDaysToEpoch(ReadUInt16(buffer, offset))
    End Function

    ''' <summary>
    ''' Adds the day count to the current epoch. On failure it returns the constructor's default
    ''' epoch literal, not GetEpoch(), so after SetEpoch the fallback differs from the active epoch.
    ''' </summary>
    Friend Function AddDaysToEpoch(days As UShort) As DateTime
        Dim value As DateTime
        Try
            value = GetEpoch().AddDays(days)
        Catch ex As Exception
            value = New DateTime(1969, 12, 31, 0, 0, 0)
        End Try
        Return value
    End Function

    ''' <summary>
    ''' A date before the epoch gives a negative floor, and one more than 65535 days after gives too
    ''' large a count. CUShort then throws OverflowException, the empty Catch swallows it, and 0 is
    ''' returned. That 0 reads back as the epoch day itself.
    ''' </summary>
    Friend Function ToDaysSinceEpoch(value As DateTime) As UShort
        Dim days As UShort = 0
        Try
            ' The fractional day count is floored before conversion, so the time of day never
            ' moves the stored date. With the default epoch, noon on 1 Jan 1970 is 1.5 days and is
            ' stored as 1. Noon on 31 Dec 1969 is 0.5 days and is stored as 0.
            days = CUShort(Math.Floor(value.Subtract(GetEpoch()).TotalDays))
        Catch ex As Exception
        End Try
        ' 0 here means the epoch day, or any date that could not be encoded.
        Return days
    End Function

    ''' <summary>
    ''' Dispatches on a category string to one of the name tables and passes name through unchanged.
    ''' Cases are tried in order, and the first resource string equal to category wins. An unknown
    ''' category leaves offset at 0, as does any unknown name inside the chosen table.
    ''' </summary>
    Friend Function LookupOffset(category As String, name As String) As Integer
        Dim offset As Integer
        Select Case category
            Case ResourceStrings.GetString(-96009329) : offset = GetAmountOffset(name)
            Case ResourceStrings.GetString(-96009602) : offset = GetFlagOffset(name)
            Case ResourceStrings.GetString(-96009641) : offset = GetCodeOffset(name)
            Case ResourceStrings.GetString(-96009659) : offset = GetCodeOffsetAlt(name)
            Case ResourceStrings.GetString(-96009678) : offset = GetKeyOffsetAlt(name)
            Case ResourceStrings.GetString(-96009696) : offset = GetOffsetByName(name)
            Case ResourceStrings.GetString(-96009711) : offset = GetLedgerOffset(name)
            Case ResourceStrings.GetString(-96009725) : offset = GetBalanceOffset(name)
            Case ResourceStrings.GetString(-96009487) : offset = GetKeyOffset(name)
            Case ResourceStrings.GetString(-96009473) : offset = GetVersionedOffsetSimple(name)
            Case ResourceStrings.GetString(-96009518) : offset = GetFlagOffsetAlt(name)
            Case ResourceStrings.GetString(-96009529) : offset = GetVersionedOffset(name)
            Case ResourceStrings.GetString(-96009545) : offset = GetStatusOffsetAlt(name)
            Case ResourceStrings.GetString(-96009563) : offset = GetSecondaryOffsetByName(name)
            Case ResourceStrings.GetString(-96009579) : offset = GetTertiaryOffsetByName(name)
            Case ResourceStrings.GetString(-96009595) : offset = GetOrderOffset(name)
            Case ResourceStrings.GetString(-96002699) : offset = GetStatusOffset(name)
            ' These two categories return 0 without consulting name.
            Case ResourceStrings.GetString(-96002716) : offset = 0
            Case ResourceStrings.GetString(-96002723) : offset = 0
        End Select
        ' A 0 result cannot be told apart from an unknown category, an unknown name or a genuine
        ' zero position.
        Return offset
    End Function

    ''' <summary>
    ''' Returns the base added by GetVersionedOffset and GetVersionedOffsetSimple. Example: version
    ''' 27 gives 4839 and version 29 gives 5735.
    ''' </summary>
    Friend Function GetVersionBase(version As Integer) As Integer
        Dim baseOffset As Integer
        Select Case version
            Case 21 : baseOffset = 0
            Case 22 : baseOffset = 0
            Case 23 : baseOffset = 0
            Case 24 : baseOffset = 0
            Case 25 : baseOffset = 4839
            Case 26 : baseOffset = 4839
            Case 27 : baseOffset = 4839
            Case 28 : baseOffset = 4839
            Case 29 : baseOffset = 5735
            ' Versions 30 and 31 share one base of 5755, 20 above version 29.
            Case 30, 31 : baseOffset = 5755
        End Select
        ' Any version not listed, including 17–20, leaves baseOffset at its default 0.
        Return baseOffset
    End Function

#End Region

    ''' <summary>
    ''' Declared inside the module, so it is referenced as DtaFormat.PlaceholderSection. It has no
    ''' members and cannot be inherited.
    ''' </summary>
    Friend NotInheritable Class PlaceholderSection

    End Class

End Module
