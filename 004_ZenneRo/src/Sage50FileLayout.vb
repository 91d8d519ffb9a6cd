' Answers, for the product code that GetProductCode returns at the moment of each call, how many
' bytes a record file, a record kind or a named field takes, and where some fields sit. It also
' supplies the byte helpers that write and read those fixed-width records. The file and kind
' lookups throw FatalException when a combination has no arm. The name-based lookups return 0
' instead, so an unmatched table or field name fails quietly. GetFieldSize routes a table name and
' a field name to one per-table helper. Day-number dates, written and read, share the base date
' held in mBaseDate.
Imports System.Text
Imports AdvantageCommonCode

''' <summary>
''' Module members are shared across the whole program, so there is one base date and one set of
''' lookups per process; nothing here is instantiated.
''' </summary>
Module Sage50FileLayout
    ''' <summary>
    ''' Every member has an arm in GetRecordSize, so a throw for a member means its product code
    ''' isn't listed in that arm. Members take implicit values from 0 in order, so inserting one
    ''' renumbers every member after it.
    ''' </summary>
    Friend Enum Sage50AccountsDtaFile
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

    ''' <summary>
    ''' Origin for the two-byte day numbers that DateFromDayNumber reads and ToDayNumber writes; day
    ''' 0 is this date itself.
    ''' </summary>
    Private mBaseDate As DateTime

    ''' <summary>
    ''' Runs once, before the module is first used, and installs the default base, so the date
    ''' helpers work without any setup call. The same constant reappears as the fallback in
    ''' DateFromDayNumber.
    ''' </summary>
    Sub New()
        SetBaseDate(New DateTime(1969, 12, 31, 0, 0, 0))
    End Sub

    Friend Function GetBaseDate() As DateTime
        Return mBaseDate
    End Function

    ''' <summary>
    ''' Changing the base moves every later conversion. A day number written before the change
    ''' decodes afterwards to a date shifted by the difference between the old and new bases.
    ''' </summary>
    Friend Sub SetBaseDate(ByVal Value As DateTime)
        mBaseDate = Value
    End Sub

    ' Returns the record size of a data file for the current version
    Friend Function GetRecordSize(ByVal FileName As Sage50AccountsDtaFile) As Integer
        ' Each arm asks for the product code again and returns from its inner Select. A code not
        ' listed for that file falls out of both Selects and reaches the throw at the end. For
        ' example, ACCOUNT with code 26 returns 15461, while ACCOUNT with code 32 throws. Some
        ' arms return 0 for early codes instead of throwing, so callers get 0 rather than an
        ' exception there.
        Select Case FileName
            ' Codes 17 to 26 share 2030; from 27 each code has its own size. Code 31 is 390 bytes
            ' larger than 30, one of the few files where 30 and 31 differ. Code 16 throws.
            Case Sage50AccountsDtaFile.ACCESSDATA

                Select Case SageAccountsSession.GetProductCode()

                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26
                        Return 2030
                    Case 27
                        Return 2558
                    Case 28
                        Return 2625
                    Case 29
                        Return 2810
                    Case 30
                        Return 2924
                    Case 31
                        Return 3314
                End Select

            ' Returns 0, not an exception, for codes 17 to 20. The size grows by 4800 from 26 to
            ' 27 (15461 to 20261) and by 8522 from 29 to 30.
            Case Sage50AccountsDtaFile.ACCOUNT

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25
                        Return 12461
                    Case 26
                        Return 15461
                    Case 27, 28, 29
                        Return 20261
                    Case 30, 31
                        Return 28783
                End Select

            ' Both of the first two arms give 403, so the size only changes at code 30, where it
            ' rises by 22 to 425. Many files below take the same +22 step from 29 to 30.
            Case Sage50AccountsDtaFile.ASTDATA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Return 403
                    Case 25, 26, 27, 28, 29
                        Return 403
                    Case 30, 31
                        Return 425
                End Select

            ' Same shape as ASTDATA: 94 through code 29, then 116 from 30.
            Case Sage50AccountsDtaFile.ASTCAT


                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Return 94
                    Case 25, 26, 27, 28, 29
                        Return 94
                    Case 30, 31
                        Return 116
                End Select

            ' Changes at nearly every code from 20 to 25, then holds at 2170 through 29. Codes 30
            ' and 31 differ (2194 and 2226), so their arms must stay separate.
            Case Sage50AccountsDtaFile.BANK

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 1662
                    Case 21
                        Return 1678
                    Case 22
                        Return 1860
                    Case 23
                        Return 2134
                    Case 24
                        Return 2148
                    Case 25, 26, 27, 28, 29
                        Return 2170
                    Case 30
                        Return 2194
                    Case 31
                        Return 2226
                End Select

            ' Fixed at 13 for every code from 17 to 31; any other code throws.
            Case Sage50AccountsDtaFile.BNKINDEX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 13
                End Select

            ' Returns 0 for codes 17 to 21, 745 through 29 and 767 from 30.
            Case Sage50AccountsDtaFile.BNKREMDA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21
                        Return 0
                    Case 22, 23, 24, 25, 26, 27, 28, 29
                        Return 745
                    Case 30, 31
                        Return 767
                End Select

            ' Returns 0 for codes 17 to 21, then 22 for every later code up to 31.
            Case Sage50AccountsDtaFile.BNKREMIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21
                        Return 0
                    Case 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 22
                End Select

            ' Jumps from 1054 to 1296 at code 30, a rise of 242, far more than the 22-byte step
            ' most files take there.
            Case Sage50AccountsDtaFile.CATEGORY

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 1054
                    Case 30, 31
                        Return 1296
                End Select

            ' Fixed at 264 for codes 17 to 31.
            Case Sage50AccountsDtaFile.CHECK_DATA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 264
                End Select

            ' Rises by 16 at code 21 (938 to 954), by 2 at 24 and by 22 at 30.
            Case Sage50AccountsDtaFile.CNTHISDA

                Select Case SageAccountsSession.GetProductCode()

                    Case 17, 18, 19, 20
                        Return 938
                    Case 21, 22, 23
                        Return 954
                    Case 24, 25, 26, 27, 28, 29
                        Return 956
                    Case 30, 31
                        Return 978
                End Select

            ' Fixed at 14 for codes 17 to 31.
            Case Sage50AccountsDtaFile.CNTHISIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 14
                End Select

            ' 112 through code 29, then 134.
            Case Sage50AccountsDtaFile.COA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 112
                    Case 30, 31
                        Return 134
                End Select

            ' The sizes match PURDA and SALDA case for case. They sit in separate arms, so editing
            ' one leaves the other two unchanged.
            Case Sage50AccountsDtaFile.COMDA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 1113
                    Case 21, 22, 23, 24, 25, 26, 27, 28
                        Return 1129
                    Case 29
                        Return 1147
                    Case 30, 31
                        Return 1169
                End Select

            ' Steps at code 19 (35 to 37), at 21 (to 53) and at 30 (to 75).
            Case Sage50AccountsDtaFile.COMMUNICATION_ADDRESS

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 35
                    Case 19, 20
                        Return 37
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 53
                    Case 30, 31
                        Return 75
                End Select

            ' Fixed at 18 for codes 17 to 31.
            Case Sage50AccountsDtaFile.COMMUNICATION_ADDRESS_INDEX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 18
                End Select

            ' Returns 0 for codes 17 and 18. From 19 it runs 156, then 172 from 21 (+16) and 194
            ' from 30 (+22).
            Case Sage50AccountsDtaFile.COUNTRY

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20
                        Return 156
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 172
                    Case 30, 31
                        Return 194
                End Select

            ' Returns 0 through code 20. It then shrinks by 8 at code 27 (138 to 130) before
            ' rising by 22 at 30.
            Case Sage50AccountsDtaFile.CURRENCY

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26
                        Return 138
                    Case 27, 28, 29
                        Return 130
                    Case 30, 31
                        Return 152
                End Select

            ' Returns 0 for 17 to 20 and 107 for 21 to 28. It more than doubles to 235 at 29, then
            ' reaches 257 at 30.
            Case Sage50AccountsDtaFile.DEPARTM

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28
                        Return 107
                    Case 29
                        Return 235
                    Case 30, 31
                        Return 257
                End Select

            ' 60, then 76 from code 21 and 98 from code 30: a +16 step, then a +22 step.
            Case Sage50AccountsDtaFile.FINBDG

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 60
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 76
                    Case 30, 31
                        Return 98
                End Select

            ' Fixed at 23 for codes 17 to 31.
            Case Sage50AccountsDtaFile.FINBDGIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 23
                End Select

            ' Fixed at 19 for codes 17 to 31.
            Case Sage50AccountsDtaFile.FINBDGNOMIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 19
                End Select

            ' Returns 0 before code 21 and 8 from 21 through 31.
            Case Sage50AccountsDtaFile.FUNDIDX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            ' Returns 0 for codes 17 to 20 and 224 for 21 only. It then gives 352 through 29 and
            ' 374 from 30.
            Case Sage50AccountsDtaFile.FUND

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21
                        Return 224
                    Case 22, 23, 24, 25, 26, 27, 28, 29
                        Return 352
                    Case 30, 31
                        Return 374
                End Select

            ' Always 3 less than GNDATA for the same code: 236 against 239, 296 against 299, 318
            ' against 321.
            Case Sage50AccountsDtaFile.GDNDATA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Return 236
                    Case 29
                        Return 296
                    Case 30, 31
                        Return 318
                End Select

            ' Steps by 60 at code 29 and by 22 at code 30.
            Case Sage50AccountsDtaFile.GNDATA
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Return 239
                    Case 29
                        Return 299
                    Case 30, 31
                        Return 321
                End Select

            ' Fixed at 28 for codes 17 to 31.
            Case Sage50AccountsDtaFile.GNINDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 28
                End Select

            ' The only arm with an explicit case for code 16 (635). Apart from SPLITIDX and
            ' STKACTIVEIDX, which ignore the code, every other file throws for 16. Sizes are not
            ' monotonic: code 20 gives 688, which is 10 less than 18 and 19.
            Case Sage50AccountsDtaFile.HEADER
                Select Case SageAccountsSession.GetProductCode()

                    Case 16
                        Return 635
                    Case 17
                        Return 669
                    Case 18, 19
                        Return 698
                    Case 20
                        Return 688
                    Case 21
                        Return 704
                    Case 22, 23
                        Return 784
                    Case 24
                        Return 893
                    Case 25
                        Return 984
                    Case 26
                        Return 986
                    Case 27, 28
                        Return 1026
                    Case 29
                        Return 1028
                    Case 30, 31
                        Return 1134
                End Select

            ' Returns 0 for codes 17 and 18 and 12 from 19 through 31.
            Case Sage50AccountsDtaFile.INVINDEX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 12
                End Select

            ' Matches INVRECIT, PUOITEM and SAOITEM case for case: 0, 593, 609, 611, 671, 693.
            ' POPRECIT and SOPRECIT differ from these only at code 19, where they return 0.
            Case Sage50AccountsDtaFile.INVITEM

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20
                        Return 593
                    Case 21, 22
                        Return 609
                    Case 23, 24, 25, 26, 27, 28
                        Return 611
                    Case 29
                        Return 671
                    Case 30, 31
                        Return 693
                End Select

            ' Same sizes as SAORDER. PUORDER matches from 21 but returns 0 for 19 and 20, where
            ' this arm gives 1985 and 1979. Code 20 is 6 bytes smaller than 19.
            Case Sage50AccountsDtaFile.INVOICE

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19
                        Return 1985
                    Case 20
                        Return 1979
                    Case 21, 22
                        Return 2090
                    Case 23
                        Return 2092
                    Case 24
                        Return 2220
                    Case 25
                        Return 2259
                    Case 26
                        Return 2261
                    Case 27
                        Return 2261
                    Case 28
                        Return 2401
                    Case 29
                        Return 2512
                    Case 30, 31
                        Return 2576
                End Select

            ' Identical to INVITEM for every code.
            Case Sage50AccountsDtaFile.INVRECIT
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20
                        Return 593
                    Case 21, 22
                        Return 609
                    Case 23, 24, 25, 26, 27, 28
                        Return 611
                    Case 29
                        Return 671
                    Case 30, 31
                        Return 693
                End Select

            ' Steps at code 21 (+16), 23 (+100), 24 (+260), 29 (+93) and 30 (+22). The +93 at 29
            ' matches the step in GetLedgerFieldSize.
            Case Sage50AccountsDtaFile.NOMINAL

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 1064

                    Case 21, 22
                        Return 1080

                    Case 23
                        Return 1180

                    Case 24, 25, 26, 27, 28
                        Return 1440

                    Case 29
                        Return 1533

                    Case 30, 31
                        Return 1555
                End Select

            ' Fixed at 13 for codes 17 to 31.
            Case Sage50AccountsDtaFile.NOMINDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 13
                End Select

            ' Returns 0 before code 21, 111 through 29 and 133 from 30.
            Case Sage50AccountsDtaFile.PCCOSTCD

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 111
                    Case 30, 31
                        Return 133
                End Select

            ' Has no case for codes 17 to 20, so they throw here instead of returning 0. The same
            ' holds for PCONTRNX, PCTRANS, the PCTRN index files, TABLEMETADATA and USAGE.
            Case Sage50AccountsDtaFile.PCONTRNS

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 373
                    Case 30, 31
                        Return 395
                End Select

            Case Sage50AccountsDtaFile.PCONTRNX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            ' Returns 90 at code 21 only, then 154 through 29 and 176 from 30; codes 17 to 20 give
            ' 0.
            Case Sage50AccountsDtaFile.PCSTAT

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21
                        Return 90
                    Case 22, 23, 24, 25, 26, 27, 28, 29
                        Return 154
                    Case 30, 31
                        Return 176
                End Select

            ' This and the PCTRNAIX, PCTRNCIX, PCTRNPIX, PCTRNPOX, PCTRNSAX and PCTRNSIX arms all
            ' give 8 for codes 21 to 31 and throw below 21.
            Case Sage50AccountsDtaFile.PCTRANIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            ' 131 for codes 21 to 29 and 153 from 30; lower codes throw.
            Case Sage50AccountsDtaFile.PCTRANS
                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 131
                    Case 30, 31
                        Return 153
                End Select

            Case Sage50AccountsDtaFile.PCTRNAIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            Case Sage50AccountsDtaFile.PCTRNCIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            Case Sage50AccountsDtaFile.PCTRNPIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            Case Sage50AccountsDtaFile.PCTRNPOX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            Case Sage50AccountsDtaFile.PCTRNSAX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            Case Sage50AccountsDtaFile.PCTRNSIX

                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 8
                End Select

            ' Returns 0 up to code 19, one code later than INVITEM, then INVITEM's sizes from 20
            ' onward.
            Case Sage50AccountsDtaFile.POPRECIT

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19
                        Return 0
                    Case 20
                        Return 593
                    Case 21, 22
                        Return 609
                    Case 23, 24, 25, 26, 27, 28
                        Return 611
                    Case 29
                        Return 671
                    Case 30, 31
                        Return 693
                End Select

            ' 136, then +16 at code 21 and +22 at code 30.
            Case Sage50AccountsDtaFile.PRICE
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 136
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 152
                    Case 30, 31
                        Return 174
                End Select

            ' Fixed at 44 for codes 17 to 31.
            Case Sage50AccountsDtaFile.PRICEIDX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 44
                End Select

            ' Returns 0 before code 21, 369 through 29 and 391 from 30.
            Case Sage50AccountsDtaFile.PRLST

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 369
                    Case 30, 31
                        Return 391
                End Select

            ' Returns 0 before code 21, then 14. This is the same pattern and value as
            ' RecordKind.PRICE_LIST_INDEX in GetRecordSizeByKind.
            Case Sage50AccountsDtaFile.PRLSTIDX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 14
                End Select

            ' Returns 0 before code 21 and 17 from 21 through 31.
            Case Sage50AccountsDtaFile.PROJIX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 17
                End Select

            ' 1283, then +16 at code 21, +128 at 22 and +22 at 30.
            Case Sage50AccountsDtaFile.PROJECT

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 1283
                    Case 21
                        Return 1299
                    Case 22, 23, 24, 25, 26, 27, 28, 29
                        Return 1427
                    Case 30, 31
                        Return 1449
                End Select

            ' Fixed at 12 for codes 17 to 31.
            Case Sage50AccountsDtaFile.PUOINDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 12
                End Select


            ' Identical to INVITEM for every code.
            Case Sage50AccountsDtaFile.PUOITEM

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20
                        Return 593
                    Case 21, 22
                        Return 609
                    Case 23, 24, 25, 26, 27, 28
                        Return 611
                    Case 29
                        Return 671
                    Case 30, 31
                        Return 693
                End Select

            ' Matches INVOICE from code 21. It returns 0 for every code up to 20, including 19 and
            ' 20, where INVOICE has sizes.
            Case Sage50AccountsDtaFile.PUORDER

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22
                        Return 2090

                    Case 23
                        Return 2092
                    Case 24
                        Return 2220
                    Case 25
                        Return 2259
                    Case 26
                        Return 2261
                    Case 27
                        Return 2261
                    Case 28
                        Return 2401
                    Case 29
                        Return 2512
                    Case 30, 31
                        Return 2576
                End Select

            ' Identical to SALES for every code. Codes 25 to 28 share 5374, and code 29 adds 896,
            ' the same step GetVersionSizeAdjust takes at 29. Code 21 adds 17 rather than 16.
            Case Sage50AccountsDtaFile.PURCHASE

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 3683
                    Case 19
                        Return 4195
                    Case 20
                        Return 4262
                    Case 21
                        Return 4279
                    Case 22
                        Return 4420
                    Case 23
                        Return 4819
                    Case 24
                        Return 5196
                    Case 25, 26, 27, 28
                        Return 5374
                    Case 29
                        Return 6270
                    Case 30, 31
                        Return 6312
                End Select

            ' Fixed at 13 for codes 17 to 31.
            Case Sage50AccountsDtaFile.PURCHASEDA_ACCOUNT_INDEX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 13
                End Select

            ' Same sizes as COMDA and SALDA.
            Case Sage50AccountsDtaFile.PURDA

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 1113
                    Case 21, 22, 23, 24, 25, 26, 27, 28
                        Return 1129
                    Case 29
                        Return 1147
                    Case 30, 31
                        Return 1169
                End Select

            ' Fixed at 17 for codes 17 to 31.
            Case Sage50AccountsDtaFile.PURDAIDX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 17
                End Select

            ' Fixed at 13 for codes 17 to 31.
            Case Sage50AccountsDtaFile.PURINDEX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 13
                End Select

            ' Returns 0 before code 21, 227 through 29 and 249 from 30.
            Case Sage50AccountsDtaFile.RECUR

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 227
                    Case 30, 31
                        Return 249
                End Select

            ' 100 up to code 20, 187 from 21, then 250 at 30, a step of 63 rather than the usual
            ' 22.
            Case Sage50AccountsDtaFile.QUEUE

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 100
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 187
                    Case 30, 31
                        Return 250
                End Select

            ' Same sizes as COMDA and PURDA.
            Case Sage50AccountsDtaFile.SALDA

                Select Case SageAccountsSession.GetProductCode()

                    Case 17, 18, 19, 20
                        Return 1113
                    Case 21, 22, 23, 24, 25, 26, 27, 28
                        Return 1129
                    Case 29
                        Return 1147
                    Case 30, 31
                        Return 1169
                End Select

            ' Fixed at 17 for codes 17 to 31.
            Case Sage50AccountsDtaFile.SALDAIDX

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 17
                End Select

            ' Identical to PURCHASE for every code.
            Case Sage50AccountsDtaFile.SALES

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 3683
                    Case 19
                        Return 4195
                    Case 20
                        Return 4262
                    Case 21
                        Return 4279
                    Case 22
                        Return 4420
                    Case 23
                        Return 4819
                    Case 24
                        Return 5196
                    Case 25, 26, 27, 28
                        Return 5374
                    Case 29
                        Return 6270
                    Case 30, 31
                        Return 6312
                End Select

            ' Fixed at 13, like SALINDEX, PURINDEX and PURCHASEDA_ACCOUNT_INDEX.
            Case Sage50AccountsDtaFile.SALESDA_ACCOUNT_INDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 13
                End Select

            Case Sage50AccountsDtaFile.SALINDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 13
                End Select

            ' Fixed at 12, like PUOINDEX.
            Case Sage50AccountsDtaFile.SAOINDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 12
                End Select

            ' Identical to INVOICE for every code.
            Case Sage50AccountsDtaFile.SAORDER
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19
                        Return 1985
                    Case 20
                        Return 1979
                    Case 21, 22
                        Return 2090
                    Case 23
                        Return 2092
                    Case 24
                        Return 2220
                    Case 25
                        Return 2259
                    Case 26
                        Return 2261
                    Case 27
                        Return 2261
                    Case 28
                        Return 2401
                    Case 29
                        Return 2512
                    Case 30, 31
                        Return 2576
                End Select

            ' Identical to INVITEM for every code.
            Case Sage50AccountsDtaFile.SAOITEM
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20
                        Return 593
                    Case 21, 22
                        Return 609
                    Case 23, 24, 25, 26, 27, 28
                        Return 611
                    Case 29
                        Return 671
                    Case 30, 31
                        Return 693
                End Select

            ' Returns 0 for codes 17 to 20, then a distinct size for every code from 21. Code 29
            ' adds 7952 over 28, and code 31 is 423 smaller than 30.
            Case Sage50AccountsDtaFile.SETUP
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21
                        Return 20985
                    Case 22
                        Return 21426
                    Case 23
                        Return 21481
                    Case 24
                        Return 22399
                    Case 25
                        Return 22817
                    Case 26
                        Return 22836
                    Case 27
                        Return 23618
                    Case 28
                        Return 24654
                    Case 29
                        Return 32606
                    Case 30
                        Return 33501
                    Case 31
                        Return 33078
                End Select

            ' Same as POPRECIT: 0 up to code 19, then INVITEM's sizes.
            Case Sage50AccountsDtaFile.SOPRECIT

                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19
                        Return 0
                    Case 20
                        Return 593
                    Case 21, 22
                        Return 609
                    Case 23, 24, 25, 26, 27, 28
                        Return 611
                    Case 29
                        Return 671
                    Case 30, 31
                        Return 693
                End Select

            ' Returns 0 before code 21, then grows at 22, 23, 24, 29 (only +2) and 30 (+29).
            Case Sage50AccountsDtaFile.SPLIT
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21
                        Return 475
                    Case 22
                        Return 513
                    Case 23
                        Return 539
                    Case 24, 25, 26, 27, 28
                        Return 609
                    Case 29
                        Return 611
                    Case 30, 31
                        Return 640
                End Select

            ' Returns 8 without consulting the product code, so unlike the other arms it never
            ' reaches the throw, even for codes outside 17 to 31.
            Case Sage50AccountsDtaFile.SPLITIDX
                Return 8

            ' Also ignores the product code; 35 is the same value STKINDEX gives for codes 17 to
            ' 31.
            Case Sage50AccountsDtaFile.STKACTIVEIDX
                Return 35

            ' Returns 0 before code 21, 64 through 29 and 86 from 30.
            Case Sage50AccountsDtaFile.STKCAT
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 64
                    Case 30, 31
                        Return 86
                End Select

            Case Sage50AccountsDtaFile.STKINDEX
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 35
                End Select

            ' Returns 0 before code 21, 292 at 21, 356 through 29 and 378 from 30.
            Case Sage50AccountsDtaFile.STKTRANS
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21
                        Return 292
                    Case 22, 23, 24, 25, 26, 27, 28, 29
                        Return 356
                    Case 30, 31
                        Return 378
                End Select

            ' Returns 0 for codes 17 and 18. Like SALES and PURCHASE, it adds 17 at code 21 rather
            ' than 16, and 22 at code 30.
            Case Sage50AccountsDtaFile.STOCK
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18
                        Return 0
                    Case 19, 20
                        Return 5412
                    Case 21
                        Return 5429
                    Case 22
                        Return 5557
                    Case 23
                        Return 5562
                    Case 24, 25, 26, 27, 28
                        Return 5757
                    Case 29
                        Return 5861
                    Case 30, 31
                        Return 5883
                End Select

            ' 109 for codes 21 to 29 and 131 from 30; lower codes throw.
            Case Sage50AccountsDtaFile.TABLEMETADATA
                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 109
                    Case 30, 31
                        Return 131
                End Select

            ' One arm serves all three files, so they always share a size. From 21 to 29 each
            ' value is 140 more than INVOICE for the same code (2090 to 2230, 2512 to 2652); at
            ' code 30 the gap is 162.
            Case Sage50AccountsDtaFile.POPRECUR, Sage50AccountsDtaFile.SOPRECUR, Sage50AccountsDtaFile.INVRECUR
                Select Case SageAccountsSession.GetProductCode()
                    Case 17
                        Return 2086
                    Case 18, 19
                        Return 2109
                    Case 20
                        Return 2103
                    Case 21, 22
                        Return 2230
                    Case 23
                        Return 2232
                    Case 24
                        Return 2360
                    Case 25
                        Return 2399
                    Case 26, 27
                        Return 2401
                    Case 28
                        Return 2541
                    Case 29
                        Return 2652
                    Case 30, 31
                        Return 2738
                End Select

            ' 358 for codes 21 to 29 and 380 from 30; lower codes throw.
            Case Sage50AccountsDtaFile.USAGE
                Select Case SageAccountsSession.GetProductCode()
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29
                        Return 358
                    Case 30, 31
                        Return 380
                End Select

        End Select

        ' Reached only when no Return fired: the product code isn't listed in that file's arm. The
        ' message joins three StringTable strings with the file and the product code. The
        ' FatalException stops the caller instead of handing back a size of 0.
        Throw New FatalException(StringTable.GetString(-54442710) & [Enum].Parse(GetType(Sage50AccountsDtaFile), FileName) & StringTable.GetString(-54442723) & SageAccountsSession.GetProductCode() & StringTable.GetString(-54442752))
    End Function

    ''' <summary>
    ''' The explicit values leave gaps (11 to 46 and 50 to 55). Header and STATUS_CODE have no arm
    ''' in GetRecordSizeByKind, so asking for either always reaches its throw.
    ''' </summary>
    Friend Enum RecordKind
        ACCOUNT_CATEGORY_KEY = 0
        ACCOUNT_NO = 1
        ACCOUNT_CONTACT = 2
        BANK_ACCOUNT = 3
        CATEGORY_KEY = 4
        COMPANY_ADDRESS = 5
        COMPANY_PHONE = 6
        COMPANY_NAME = 7
        CUSTOMER_CATEGORY_KEY = 8
        CUSTOMER_ADDRESS = 9
        CUSTOMER_PHONE = 10
        ACCOUNT_SALES = 47
        ACCOUNT_PURCHASE = 48
        BANK_FINANCE_ACCOUNT = 49
        STOCK_CATEGORY_KEY = 56
        CURRENCY_RECORD = 57
        ADJUSTMENT = 58
        PRICE_LIST_INDEX = 59
        Header = 60
        STATUS_CODE = 61
    End Enum

    ''' <summary>
    ''' Sizes a record by kind rather than by file, with the same rule: an unlisted kind or product
    ''' code falls through to FatalException.
    ''' </summary>
    Friend Function GetRecordSizeByKind(ByVal iFieldKey As RecordKind) As Integer

        ' Read once into a local, so every comparison in one call uses the same product code.
        Dim lCurrencyVersion As Integer = SageAccountsSession.GetProductCode()

        Select Case iFieldKey

            ' 1077 through code 26, dropping to 1069 at 27, then 1100 at 28 and 1149 from 29.
            Case RecordKind.ACCOUNT_CATEGORY_KEY
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26
                        Return 1077
                    Case 27
                        Return 1069
                    Case 28
                        Return 1100
                    Case 29, 30, 31
                        Return 1149
                End Select

            Case RecordKind.ACCOUNT_NO
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 41
                End Select

            Case RecordKind.ACCOUNT_CONTACT
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 342
                End Select

            ' Equal to ACCOUNT_PURCHASE for every code. Code 21 is 3 smaller than code 20 (4104
            ' against 4107).
            Case RecordKind.BANK_ACCOUNT
                Select Case lCurrencyVersion
                    Case 17, 18
                        Return 3528
                    Case 19
                        Return 4040
                    Case 20
                        Return 4107
                    Case 21
                        Return 4104
                    Case 22
                        Return 4245
                    Case 23
                        Return 4636
                    Case 24
                        Return 5013
                    Case 25, 26, 27, 28
                        Return 5191
                    Case 29
                        Return 6087
                    Case 30, 31
                        Return 6107
                End Select

            ' The category-key, address and phone sizes come in equal pairs that never change with
            ' the code: 82, 143 and 832 for both the company and the customer forms.
            Case RecordKind.CATEGORY_KEY
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 82
                End Select

            Case RecordKind.COMPANY_ADDRESS
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 143
                End Select

            Case RecordKind.COMPANY_PHONE
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 832
                End Select

            Case RecordKind.COMPANY_NAME
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 68
                End Select

            Case RecordKind.CUSTOMER_CATEGORY_KEY
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 82
                End Select

            Case RecordKind.CUSTOMER_ADDRESS
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 143
                End Select

            Case RecordKind.CUSTOMER_PHONE
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 832
                End Select

            ' Exactly 344 smaller than ACCOUNT_PURCHASE at every code, for example 4847 against
            ' 5191 for codes 25 to 28. From code 25 these values minus 8 give
            ' GetVersionSizeAdjust: 4847 - 8 = 4839, 5743 - 8 = 5735, 5763 - 8 = 5755.
            Case RecordKind.ACCOUNT_SALES
                Select Case lCurrencyVersion
                    Case 17, 18
                        Return 3184
                    Case 19
                        Return 3696
                    Case 20
                        Return 3763
                    Case 21
                        Return 3760
                    Case 22
                        Return 3901
                    Case 23
                        Return 4292
                    Case 24
                        Return 4669
                    Case 25, 26, 27, 28
                        Return 4847
                    Case 29
                        Return 5743
                    Case 30, 31
                        Return 5763
                End Select

            Case RecordKind.ACCOUNT_PURCHASE
                Select Case lCurrencyVersion
                    Case 17, 18
                        Return 3528
                    Case 19
                        Return 4040
                    Case 20
                        Return 4107
                    Case 21
                        Return 4104
                    Case 22
                        Return 4245
                    Case 23
                        Return 4636
                    Case 24
                        Return 5013
                    Case 25, 26, 27, 28
                        Return 5191
                    Case 29
                        Return 6087
                    Case 30, 31
                        Return 6107
                End Select

            ' Equal to ACCOUNT_PURCHASE up to code 20. It is 150 more at 21 and 22 and 158 more
            ' from 23 onward, for example 6245 against 6087 at 29.
            Case RecordKind.BANK_FINANCE_ACCOUNT
                Select Case lCurrencyVersion
                    Case 17, 18
                        Return 3528
                    Case 19
                        Return 4040
                    Case 20
                        Return 4107
                    Case 21
                        Return 4254
                    Case 22
                        Return 4395
                    Case 23
                        Return 4794
                    Case 24
                        Return 5171
                    Case 25, 26, 27, 28
                        Return 5349
                    Case 29
                        Return 6245
                    Case 30, 31
                        Return 6265
                End Select

            ' Fixed at 97 for codes 17 to 31.
            Case RecordKind.STOCK_CATEGORY_KEY
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 97
                End Select

            ' Returns 0 through code 20, 380 through 28 and 440 from 29. Unlike the CURRENCY file
            ' size, it does not change at code 30.
            Case RecordKind.CURRENCY_RECORD
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28
                        Return 380
                    Case 29, 30, 31
                        Return 440
                End Select

            ' Returns 0 through code 20, then 5 from 21 through 31.
            Case RecordKind.ADJUSTMENT
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 5
                End Select

            Case RecordKind.PRICE_LIST_INDEX
                Select Case lCurrencyVersion
                    Case 17, 18, 19, 20
                        Return 0
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Return 14
                End Select

        End Select

        ' Shares its middle and closing StringTable strings with GetRecordSize's message and
        ' differs only in the opening string.
        Throw New FatalException(StringTable.GetString(-54442647) & iFieldKey & StringTable.GetString(-54442723) & lCurrencyVersion & StringTable.GetString(-54442752))

    End Function

    ''' <summary>
    ''' Case labels are StringTable lookups evaluated in order on each call, and the first equal
    ''' string wins. An unmatched name, or a code outside 17 to 31, returns 0 because Width is never
    ''' assigned. Each matched name yields one width for all codes, since its two inner arms agree.
    ''' </summary>
    Friend Function GetFieldWidth(ByVal FieldName As String) As Integer
        Dim Width As Integer
        Select Case FieldName
            Case StringTable.GetString(-54381066)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 236
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 236
                End Select
            Case StringTable.GetString(-54442664)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 321
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 321
                End Select
            ' This name also keys GetLedgerFieldSize (1387 or 1480) and GetCompanyFieldSize
            ' (1797). The table name passed to GetFieldSize decides which helper's value comes
            ' back.
            Case StringTable.GetString(-54327490)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 204
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 204
                End Select
            Case StringTable.GetString(-54442677)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 337
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 337
                End Select
            ' This name also keys GetLedgerFieldSize (1391 or 1484) and GetCompanyFieldSize
            ' (1801), 4 more than the previous name's value in each.
            Case StringTable.GetString(-54327520)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Width = 208
                End Select
            Case StringTable.GetString(-54442561)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 216
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 216
                End Select
            Case StringTable.GetString(-54442592)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 224
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 224
                End Select
            ' This name also keys GetCompanyFieldSize, where it gives 1793.
            Case StringTable.GetString(-54327533)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 212
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 212
                End Select
            ' GetSecondaryFieldWidth gives 104 for this same name, 9 less than here.
            Case StringTable.GetString(-54442608)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 113
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 113
                End Select
            Case StringTable.GetString(-54442624)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 220
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 220
                End Select
            Case StringTable.GetString(-54442507)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 228
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 228
                End Select
            ' GetSecondaryFieldWidth gives 135 for this same name, 33 less than here.
            Case StringTable.GetString(-54442523)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 168
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 168
                End Select
            ' GetSecondaryFieldWidth gives 159 for this same name, again 33 less than here.
            Case StringTable.GetString(-54442537)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 192
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 192
                End Select
            Case StringTable.GetString(-54442959)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 160
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 160
                End Select
            Case StringTable.GetString(-54327574)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 152
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 152
                End Select
            Case StringTable.GetString(-54442976)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 184
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 184
                End Select
            Case StringTable.GetString(-54442997)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 176
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 176
                End Select
        End Select
        Return Width
    End Function

    ''' <summary>
    ''' Same lookup shape as GetFieldWidth: names are compared in order, and an unmatched name or a
    ''' code outside 17 to 31 returns 0. Three names here also appear in GetFieldWidth with larger
    ''' widths.
    ''' </summary>
    Friend Function GetSecondaryFieldWidth(ByVal FieldName As String) As Integer
        Dim Width As Integer
        Select Case FieldName
            Case StringTable.GetString(-54442894)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 187
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 187
                End Select
            ' The only name here with a single inner arm; it gives 175 for every code from 17 to
            ' 31.
            Case StringTable.GetString(-54353093)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Width = 175
                End Select
            Case StringTable.GetString(-54442908)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 191
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 191
                End Select
            Case StringTable.GetString(-54442921)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 195
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 195
                End Select
            Case StringTable.GetString(-54442824)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 179
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 179
                End Select
            Case StringTable.GetString(-54442837)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 171
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 171
                End Select
            Case StringTable.GetString(-54442851)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 199
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 199
                End Select
            Case StringTable.GetString(-54442866)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 183
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 183
                End Select
            Case StringTable.GetString(-54442767)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 277
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 277
                End Select
            Case StringTable.GetString(-54442523)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 135
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 135
                End Select
            Case StringTable.GetString(-54442537)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 159
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 159
                End Select
            Case StringTable.GetString(-54442608)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 104
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 104
                End Select
        End Select
        Return Width
    End Function

    ''' <summary>
    ''' Same shape as GetFieldWidth, with widths from 156 to 172. An unmatched name or code returns
    ''' 0.
    ''' </summary>
    Friend Function GetSmallFieldWidth(ByVal FieldName As String) As Integer
        Dim Width As Integer
        Select Case FieldName
            Case StringTable.GetString(-54442781)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 156
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 156
                End Select
            Case StringTable.GetString(-54442798)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 168
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 168
                End Select
            Case StringTable.GetString(-54442811)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 172
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 172
                End Select
            Case StringTable.GetString(-54443212)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Width = 160
                End Select
            Case StringTable.GetString(-54443237)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Width = 164
                    Case 25, 26, 27, 28, 29, 30, 31
                        Width = 164
                End Select
        End Select
        Return Width
    End Function

    ''' <summary>
    ''' Four of the names resolve to a fixed distance past GetVersionSizeAdjust, so their offsets
    ''' move with the product code. With code 29, the second name gives 356 + 5735 = 6091; with code
    ''' 22 it gives 356. An unmatched name returns 0.
    ''' </summary>
    Friend Function GetVersionedOffset(ByVal FieldName As String) As Integer
        Dim Offset As Integer
        ' Computed once before the Select. For codes 17 to 24 it is 0, so the derived offsets
        ' reduce to their constants.
        Dim SizeAdjust As Integer = GetVersionSizeAdjust(SageAccountsSession.GetProductCode())
        Select Case FieldName
            Case StringTable.GetString(-54333343)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = SizeAdjust
                End Select
            Case StringTable.GetString(-54341812)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = 356 + SizeAdjust
                End Select
            Case StringTable.GetString(-54341723)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = 360 + SizeAdjust
                End Select
            ' Fixed per code rather than derived from SizeAdjust. From code 24 onward each value
            ' is 4 below ACCOUNT_PURCHASE's size (5013 - 4 = 5009, 5191 - 4 = 5187, 6087 - 4 =
            ' 6083, 6107 - 4 = 6103), and codes 17 to 23 also get 5009.
            Case StringTable.GetString(-54344386)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Offset = 5009
                    Case 25, 26, 27, 28
                        Offset = 5187
                    Case 29
                        Offset = 6083
                    Case 30, 31
                        Offset = 6103
                End Select
            ' From code 25 each value is 12 below ACCOUNT_PURCHASE's size (5191 - 12 = 5179, 6087
            ' - 12 = 6075, 6107 - 12 = 6095); codes 17 to 24 share 5179 as well.
            Case StringTable.GetString(-54344413)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Offset = 5179
                    Case 29
                        Offset = 6075
                    Case 30, 31
                        Offset = 6095
                End Select
            ' Present here but not in GetLegacyOffset, so this name gives SizeAdjust + 482 here
            ' and 0 there. With code 30 that is 5755 + 482 = 6237.
            Case StringTable.GetString(-54344430)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = SizeAdjust + 482
                End Select
        End Select
        Return Offset
    End Function

    ''' <summary>
    ''' Same arms and values as GetVersionedOffset, except that it lacks the last name, which falls
    ''' through to 0 here.
    ''' </summary>
    Friend Function GetLegacyOffset(ByVal FieldName As String) As Integer
        Dim Offset As Integer
        Dim SizeAdjust As Integer = GetVersionSizeAdjust(SageAccountsSession.GetProductCode())
        Select Case FieldName
            Case StringTable.GetString(-54333343)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = SizeAdjust
                End Select
            Case StringTable.GetString(-54341812)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = 356 + SizeAdjust
                End Select
            Case StringTable.GetString(-54341723)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Offset = 360 + SizeAdjust
                End Select
            Case StringTable.GetString(-54344386)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24
                        Offset = 5009
                    Case 25, 26, 27, 28
                        Offset = 5187
                    Case 29
                        Offset = 6083
                    Case 30, 31
                        Offset = 6103
                End Select
            Case StringTable.GetString(-54344413)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Offset = 5179
                    Case 29
                        Offset = 6075
                    Case 30, 31
                        Offset = 6095
                End Select
        End Select
        Return Offset
    End Function

    ''' <summary>
    ''' Both sizes rise by 93 at code 29, the same step NOMINAL's record size takes there (1440 to
    ''' 1533). An unmatched name returns 0.
    ''' </summary>
    Friend Function GetLedgerFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        Select Case FieldName
            Case StringTable.GetString(-54327490)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Size = 1387
                    Case 29, 30, 31
                        Size = 1480
                End Select
            Case StringTable.GetString(-54327520)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Size = 1391
                    Case 29, 30, 31
                        Size = 1484
                End Select
        End Select
        Return Size
    End Function

    ''' <summary>
    ''' Three names with fixed sizes for codes 17 to 31; any other name or code returns 0.
    ''' </summary>
    Friend Function GetTransactionFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        Select Case FieldName
            Case StringTable.GetString(-54443252)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1230
                End Select
            Case StringTable.GetString(-54443138)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1172
                End Select
            Case StringTable.GetString(-54443167)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1180
                End Select
        End Select
        Return Size
    End Function

    ''' <summary>
    ''' Five names with fixed sizes for codes 17 to 31. Four of the names also key GetFieldWidth
    ''' with much smaller values, so the table name passed to GetFieldSize decides the result.
    ''' </summary>
    Friend Function GetCompanyFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        Select Case FieldName
            Case StringTable.GetString(-54327490)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1797
                End Select
            Case StringTable.GetString(-54327436)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1164
                End Select
            Case StringTable.GetString(-54327520)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1801
                End Select
            Case StringTable.GetString(-54327533)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1793
                End Select
            Case StringTable.GetString(-54327547)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 1785
                End Select
        End Select
        Return Size
    End Function

    ''' <summary>
    ''' Recognises a single name and returns 69 for it. Any other name, or a code outside 17 to 31,
    ''' returns 0.
    ''' </summary>
    Friend Function GetCheckFlagSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54328026) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 69
            End Select
        End If
        Return Size
    End Function

    ''' <summary>
    ''' Same name and result as GetCheckFlagSize; GetFieldSize reaches the two through different
    ''' table names.
    ''' </summary>
    Friend Function GetCheckFlagSizeAlt(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54328026) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 69
            End Select
        End If
        Return Size
    End Function

    ''' <summary>
    ''' Recognises a single name and returns 27 for it; anything else returns 0.
    ''' </summary>
    Friend Function GetSmallFlagSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54443184) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 27
            End Select
        End If
        Return Size
    End Function

    ''' <summary>
    ''' Same name as GetSmallFlagSize but returns 23 instead of 27.
    ''' </summary>
    Friend Function GetTinyFlagSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54443184) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 23
            End Select
        End If
        Return Size
    End Function

    ''' <summary>
    ''' The first name maps to 0, the same as an unmatched name, so a 0 result doesn't show which
    ''' case applied. The second name rises from 153 to 257 at code 29, an increase of 104.
    ''' </summary>
    Friend Function GetOptionFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        Select Case FieldName
            Case StringTable.GetString(-54443184)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        Size = 0
                End Select
            Case StringTable.GetString(-54443197)
                Select Case SageAccountsSession.GetProductCode()
                    Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
                        Size = 153
                    Case 29, 30, 31
                        Size = 257
                End Select
        End Select
        Return Size
    End Function

    ''' <summary>
    ''' Returns 0 for every input, matched or not. This function, GetFlagOnlySize, GetEmptyFieldSize
    ''' and GetNullFieldSize all behave the same way.
    ''' </summary>
    Friend Function GetBooleanFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54443184) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 0
            End Select
        End If
        Return Size
    End Function

    Friend Function GetFlagOnlySize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54443184) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 0
            End Select
        End If
        Return Size
    End Function

    Friend Function GetEmptyFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54443184) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 0
            End Select
        End If
        Return Size
    End Function

    Friend Function GetNullFieldSize(ByVal FieldName As String) As Integer
        Dim Size As Integer
        If FieldName = StringTable.GetString(-54443184) Then
            Select Case SageAccountsSession.GetProductCode()
                Case 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                    Size = 0
            End Select
        End If
        Return Size
    End Function

    ''' <summary>
    ''' Copies exactly Length bytes from GetFixedStringBytes into Buffer starting at Offset,
    ''' overwriting what was there. If Offset + Length runs past the end of Buffer,
    ''' IndexOutOfRangeException is thrown partway through, after the earlier bytes are already
    ''' written.
    ''' </summary>
    Friend Sub WriteFixedString(ByRef Buffer As Byte(), ByVal Value As String, ByVal Offset As Integer, ByVal Length As Integer)
        Dim Bytes As Byte() = GetFixedStringBytes(Value, Length)
        For i As Integer = 0 To Bytes.Length - 1
            Buffer(i + Offset) = Bytes(i)
        Next
    End Sub

    ''' <summary>
    ''' Little-endian: 258 is written as 2 then 1. The And 255 mask keeps each byte in range;
    ''' without it, Convert.ToByte would throw OverflowException for the low byte of any value above
    ''' 255.
    ''' </summary>
    Friend Sub WriteUInt16(ByRef Buffer As Byte(), ByVal Value As UShort, ByVal Offset As Integer)
        Buffer(Offset) = Convert.ToByte(Value And 255)
        Buffer(Offset + 1) = Convert.ToByte((Value >> 8) And 255)
    End Sub

    ''' <summary>
    ''' Value &gt;&gt; 8 on an Integer is an arithmetic shift, so negative numbers keep their sign
    ''' bits, and the mask keeps each byte in range. 1000 becomes 232, 3, 0, 0, and -1 becomes four
    ''' bytes of 255.
    ''' </summary>
    Friend Sub WriteInt32(ByRef Buffer As Byte(), ByVal Value As Integer, ByVal Offset As Integer)
        Buffer(Offset) = Convert.ToByte(Value And 255)
        Buffer(Offset + 1) = Convert.ToByte((Value >> 8) And 255)
        Buffer(Offset + 2) = Convert.ToByte((Value >> 16) And 255)
        Buffer(Offset + 3) = Convert.ToByte((Value >> 24) And 255)
    End Sub

    ''' <summary>
    ''' Stores the IEEE 754 bit pattern byte by byte, lowest byte first, so the layout doesn't
    ''' depend on the machine's byte order. 1.0 becomes 0, 0, 0, 0, 0, 0, 240, 63.
    ''' </summary>
    Friend Sub WriteDouble(ByRef Buffer As Byte(), ByVal Value As Double, ByVal Offset As Integer)
        Dim Bits As Long = BitConverter.DoubleToInt64Bits(Value)
        Buffer(Offset) = Convert.ToByte(Bits And 255L)
        Buffer(Offset + 1) = Convert.ToByte((Bits >> 8) And 255L)
        Buffer(Offset + 2) = Convert.ToByte((Bits >> 16) And 255L)
        Buffer(Offset + 3) = Convert.ToByte((Bits >> 24) And 255L)
        Buffer(Offset + 4) = Convert.ToByte((Bits >> 32) And 255L)
        Buffer(Offset + 5) = Convert.ToByte((Bits >> 40) And 255L)
        Buffer(Offset + 6) = Convert.ToByte((Bits >> 48) And 255L)
        Buffer(Offset + 7) = Convert.ToByte((Bits >> 56) And 255L)
    End Sub

    ''' <summary>
    ''' A date that ToDayNumber can't represent is written as 0, which reads back as the base date
    ''' itself.
    ''' </summary>
    Friend Sub WriteDayNumber(ByRef Buffer As Byte(), ByVal Value As DateTime, ByVal Offset As Integer)
        Dim DayNumber As UShort = ToDayNumber(Value)
        WriteUInt16(Buffer, DayNumber, Offset)
    End Sub

    ''' <summary>
    ''' Writes 8 bytes: the OLE Automation day count as a double. Unlike WriteDayNumber, it keeps
    ''' the time of day and doesn't depend on the base date; ReadOADate reads it back.
    ''' </summary>
    Friend Sub WriteOADate(ByRef Buffer As Byte(), ByVal Value As DateTime, ByVal Offset As Integer)
        Dim OADate As Double = Value.ToOADate()
        WriteDouble(Buffer, OADate, Offset)
    End Sub

    ''' <summary>
    ''' Checks that the two bytes fit before reading, so a short buffer raises a plain Exception
    ''' whose message carries the offset and the buffer length. BitConverter reads in the machine's
    ''' byte order, which matches WriteUInt16 on a little-endian machine.
    ''' </summary>
    Friend Function ReadUInt16(ByVal Data As Byte(), ByVal Offset As Integer) As UShort
        If Data.Length < Offset + 2 Then
            Throw New Exception(StringTable.GetString(-54443096) & Offset & StringTable.GetString(-54443060) & Data.Length & StringTable.GetString(-54443467))
        End If
        Return BitConverter.ToUInt16(Data, Offset)
    End Function

    ''' <summary>
    ''' Same check as ReadUInt16, but signed: the bytes 255, 255 read as -1 here and as 65535 there.
    ''' </summary>
    Friend Function ReadInt16(ByVal Data As Byte(), ByVal Offset As Integer) As Short
        If Data.Length < Offset + 2 Then
            Throw New Exception(StringTable.GetString(-54443482) & Offset & StringTable.GetString(-54443060) & Data.Length & StringTable.GetString(-54443467))
        End If
        Return BitConverter.ToInt16(Data, Offset)
    End Function

    ''' <summary>
    ''' Needs four bytes from Offset; otherwise it throws a plain Exception with the offset and the
    ''' buffer length in the message.
    ''' </summary>
    Friend Function ReadInt32(ByVal Data As Byte(), ByVal Offset As Integer) As Integer
        If Data.Length < Offset + 4 Then
            Throw New Exception(StringTable.GetString(-54443333) & Offset & StringTable.GetString(-54443060) & Data.Length & StringTable.GetString(-54443467))
        End If
        Return BitConverter.ToInt32(Data, Offset)
    End Function

    ''' <summary>
    ''' Needs eight bytes from Offset, with the same kind of length check and message as the other
    ''' integer readers.
    ''' </summary>
    Friend Function ReadUInt64(ByVal Data As Byte(), ByVal Offset As Integer) As ULong
        If Data.Length < Offset + 8 Then
            Throw New Exception(StringTable.GetString(-54443311) & Offset & StringTable.GetString(-54443060) & Data.Length & StringTable.GetString(-54443467))
        End If
        Return BitConverter.ToUInt64(Data, Offset)
    End Function

    ''' <summary>
    ''' Returns a new 4-byte array with the same little-endian layout WriteInt32 stores, for callers
    ''' that need the bytes themselves rather than an in-place write.
    ''' </summary>
    Friend Function GetInt32Bytes(ByVal Value As Integer) As Byte()
        Return New Byte() {Convert.ToByte(Value And 255), Convert.ToByte((Value >> 8) And 255), Convert.ToByte((Value >> 16) And 255), Convert.ToByte((Value >> 24) And 255)}
    End Function

    ''' <summary>
    ''' Appending Length spaces and then cutting to Length pads short values and truncates long
    ''' ones. "AB" with Length 4 gives 65, 66, 32, 32, and "ABCDE" with Length 3 gives 65, 66, 67. A
    ''' Nothing value counts as empty and yields all spaces. Each byte comes from Asc, so it follows
    ''' the system ANSI code page, and an Asc result outside 0 to 255 makes Convert.ToByte throw.
    ''' </summary>
    Friend Function GetFixedStringBytes(ByVal Value As String, ByVal Length As Integer) As Byte()
        Dim Padded As String = (Value & Space(Length)).Substring(0, Length)
        Dim Bytes(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            Bytes(i) = Convert.ToByte(Asc(Padded(i)))
        Next
        Return Bytes
    End Function

    ''' <summary>
    ''' Compares lengths first, then byte by byte, stopping at the first difference; two empty
    ''' arrays are equal. A Nothing argument throws when its Length is read.
    ''' </summary>
    Friend Function BytesEqual(ByVal First As Byte(), ByVal Second As Byte()) As Boolean
        If First.Length <> Second.Length Then
            Return False
        Else
            For i As Integer = 0 To First.Length - 1
                If First(i) <> Second(i) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Delegates to FillBytes with 0, so the same bounds behaviour applies.
    ''' </summary>
    Friend Sub ClearBytes(ByRef Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
        FillBytes(Buffer, Offset, Count, 0)
    End Sub

    ''' <summary>
    ''' A Count of 0 or less writes nothing. An index past the end of Buffer throws after the
    ''' earlier bytes are already filled.
    ''' </summary>
    Friend Sub FillBytes(ByRef Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer, ByVal Value As Byte)
        For i As Integer = 0 To Count - 1
            Buffer(i + Offset) = Value
        Next
    End Sub

    ''' <summary>
    ''' Decodes exactly Length bytes as code page 1252, one character per byte. It then removes
    ''' every occurrence of a StringTable string, so the result can be shorter than Length.
    ''' </summary>
    Friend Function ReadCp1252String(ByVal Data As Byte(), ByVal Offset As Integer, ByVal Length As Integer) As String
        Return Encoding.GetEncoding(1252).GetString(Data, Offset, Length).Replace(StringTable.GetString(-54443660), String.Empty)
    End Function

    ''' <summary>
    ''' Returns 0.0 in place of NaN, so a NaN stored in the record reaches the caller as zero;
    ''' infinities pass through unchanged. There is no length check, so fewer than 8 bytes after
    ''' Offset makes BitConverter throw.
    ''' </summary>
    Friend Function ReadDouble(ByVal Data As Byte(), ByVal Offset As Integer) As Double
        Dim Value As Double = BitConverter.ToDouble(Data, Offset)
        If Double.IsNaN(Value) Then
            Value = 0.0
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Any failure returns DateTime.MinValue instead of throwing, including a buffer too short for
    ''' BitConverter and a double outside the range FromOADate accepts.
    ''' </summary>
    Friend Function ReadOADate(ByVal Data As Byte(), ByVal Offset As Integer) As DateTime
        Dim Value As DateTime
        Try
            Value = DateTime.FromOADate(BitConverter.ToDouble(Data, Offset))
        Catch ex As Exception
            Value = DateTime.MinValue
        End Try
        Return Value
    End Function

    ''' <summary>
    ''' The length check comes from ReadUInt16, so a short buffer throws here. Converting the day
    ''' number itself falls back quietly inside DateFromDayNumber.
    ''' </summary>
    Friend Function ReadDate(ByVal Data As Byte(), ByVal Offset As Integer) As DateTime
        Return DateFromDayNumber(ReadUInt16(Data, Offset))
    End Function

    ''' <summary>
    ''' The largest day number, 65535, is about 179 years past the base, which stays within DateTime
    ''' for the default base. So the Catch only fires if SetBaseDate installed a base near
    ''' DateTime.MaxValue, and it then returns the constructor's constant, not the current base. Day
    ''' 0 gives the base itself, and day 1 gives the day after it.
    ''' </summary>
    Friend Function DateFromDayNumber(ByVal DayNumber As UShort) As DateTime
        Dim Value As DateTime
        Try
            Value = GetBaseDate().AddDays(DayNumber)
        Catch ex As Exception
            Value = New DateTime(1969, 12, 31, 0, 0, 0)
        End Try
        Return Value
    End Function

    ''' <summary>
    ''' With the base at midnight, DateFromDayNumber(ToDayNumber(d)) returns d's calendar day at
    ''' midnight, because the floor drops the time of day.
    ''' </summary>
    Friend Function ToDayNumber(ByVal Value As DateTime) As UShort
        Dim DayNumber As UShort = 0
        Try
            ' TotalDays is rounded down before conversion, so the time of day does not move the
            ' result. 1970-01-01 12:00 is 1.5 days past the base and becomes 1, and 1970-01-02
            ' 12:00 is 2.5 and becomes 2. A date before the base, or more than 65535 days after it,
            ' overflows the UShort. The empty Catch then leaves DayNumber at 0.
            DayNumber = CUShort(Math.Floor(Value.Subtract(GetBaseDate()).TotalDays))
        Catch ex As Exception
        End Try
        Return DayNumber
    End Function

    ''' <summary>
    ''' Dispatches on the table name to one helper, which then dispatches on the field name. An
    ''' unknown table gives 0, as do the last two named tables. The GetLegacyOffset and
    ''' GetVersionedOffset results include GetVersionSizeAdjust and are returned unchanged like any
    ''' size.
    ''' </summary>
    Friend Function GetFieldSize(ByVal TableName As String, ByVal FieldName As String) As Integer
        Dim Size As Integer
        Select Case TableName
            Case StringTable.GetString(-54327103)
                Size = GetCompanyFieldSize(FieldName)
            Case StringTable.GetString(-54443668)
                Size = GetCheckFlagSize(FieldName)
            Case StringTable.GetString(-54443689)
                Size = GetSmallFlagSize(FieldName)
            Case StringTable.GetString(-54443707)
                Size = GetTinyFlagSize(FieldName)
            Case StringTable.GetString(-54443600)
                Size = GetNullFieldSize(FieldName)
            Case StringTable.GetString(-54384908)
                Size = GetFieldWidth(FieldName)
            Case StringTable.GetString(-54443602)
                Size = GetLedgerFieldSize(FieldName)
            Case StringTable.GetString(-54300763)
                Size = GetTransactionFieldSize(FieldName)
            Case StringTable.GetString(-54443632)
                Size = GetEmptyFieldSize(FieldName)
            Case StringTable.GetString(-54443634)
                Size = GetLegacyOffset(FieldName)
            ' GetCheckFlagSizeAlt returns the same values as GetCheckFlagSize, but it is reached
            ' through a different table name.
            Case StringTable.GetString(-54443533)
                Size = GetCheckFlagSizeAlt(FieldName)
            Case StringTable.GetString(-54343986)
                Size = GetVersionedOffset(FieldName)
            Case StringTable.GetString(-54443546)
                Size = GetFlagOnlySize(FieldName)
            Case StringTable.GetString(-54385020)
                Size = GetSecondaryFieldWidth(FieldName)
            Case StringTable.GetString(-54443564)
                Size = GetSmallFieldWidth(FieldName)
            Case StringTable.GetString(-54443580)
                Size = GetOptionFieldSize(FieldName)
            Case StringTable.GetString(-54443980)
                Size = GetBooleanFieldSize(FieldName)
            Case StringTable.GetString(-54443995)
                Size = 0
            Case StringTable.GetString(-54444020)
                Size = 0
        End Select
        Return Size
    End Function

    ''' <summary>
    ''' Codes 21 to 24 set 0 explicitly, and any unlisted code, including 17 to 20, also yields 0
    ''' because Adjust starts at 0. From code 25 the value is 4839, then 5735 at 29 and 5755 at 30
    ''' and 31. Each is 8 less than ACCOUNT_SALES's record size for the same code.
    ''' </summary>
    Friend Function GetVersionSizeAdjust(ByVal Version As Integer) As Integer
        Dim Adjust As Integer
        Select Case Version
            Case 21
                Adjust = 0
            Case 22
                Adjust = 0
            Case 23
                Adjust = 0
            Case 24
                Adjust = 0
            Case 25
                Adjust = 4839
            Case 26
                Adjust = 4839
            Case 27
                Adjust = 4839
            Case 28
                Adjust = 4839
            Case 29
                Adjust = 5735
            Case 30, 31
                Adjust = 5755
        End Select
        Return Adjust
    End Function
End Module
