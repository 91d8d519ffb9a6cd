' Maps one row of an order-line query onto a typed object and derives a stock code from it. The
' constructor reads 23 columns by position, 0 to 22, through DataHelpers.ReadValue and stores each
' in the matching property, so the query's column order is the contract. callConstructor exposes
' that constructor as a shared function. buildIxnorexStockCode joins the publication's prefix from
' the private map with classification and an optional suffix, and ToString reports the line id.
' The settings class here registers a save-on-shutdown handler the first time Default is read, in
' Windows Forms builds only.
Imports AdvantageCommonCode
Partial Module LineItemFunctions


    Partial Public Class IxnorexOrderLineTO

        ''' <summary>
        ''' Keys must match the publication column exactly, using the dictionary's default
        ''' case-sensitive comparer. Values are the stock-code prefixes. Any publication not listed
        ''' here makes buildIxnorexStockCode log an error and throw.
        ''' </summary>
        Private ReadOnly _prefixesByPublication As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
            {"AMPDB", "AMP"},
            {"EWTNDB", "EWTN"},
            {"IrelandsOwnDB", "IO"},
            {"TablePlatterDB", "TP"},
            {"THEREALPAPERDB", "TRP"}
        }
        ''' <summary>
        ''' Backing fields for the public properties below; the constructor fills them through those
        ''' properties, not directly.
        ''' </summary>
        Private _urn As Integer
        Private _lineId As Integer
        Private _financeAccount As String
        Private _custId As Integer
        Private _company As String
        Private _addressOne As String
        Private _addressTwo As String
        Private _addressThree As String
        Private _addressFour As String
        Private _addressFive As String
        Private _email As String
        Private _payType As String
        Private _classification As Integer
        Private _poNumber As String
        Private _narrativeLine As String
        Private _netAmount As Decimal
        ''' <summary>
        ''' Quantity and vat are held as text while the amounts are Decimal, so any arithmetic on
        ''' them needs a conversion first.
        ''' </summary>
        Private _quantity As String
        Private _agencyAmount As Decimal
        Private _vat As String
        Private _publication As String
        Private _dateOfInsert As Date
        Private _operatorFromSQL As String
        Private _salesRep As String

        ''' <summary>
        ''' Each ordinal must line up with the query's select list: column 0 goes to urn, 19 to
        ''' publication and 22 to salesRep. A value whose type cannot become the property's type
        ''' raises InvalidCastException.
        ''' </summary>
        Friend Sub New(record As IDataRecord)

            Try
                ' The assignments run in order, so a failure at one column stops the rest. The
                ' partly filled object is never handed back, because the exception escapes New.
                urn = DataHelpers.ReadValue(record, 0)
                lineId = DataHelpers.ReadValue(record, 1)
                financeAccount = DataHelpers.ReadValue(record, 2)
                custId = DataHelpers.ReadValue(record, 3)
                company = DataHelpers.ReadValue(record, 4)
                addressOne = DataHelpers.ReadValue(record, 5)
                addressTwo = DataHelpers.ReadValue(record, 6)
                addressThree = DataHelpers.ReadValue(record, 7)
                addressFour = DataHelpers.ReadValue(record, 8)
                addressFive = DataHelpers.ReadValue(record, 9)
                email = DataHelpers.ReadValue(record, 10)
                payType = DataHelpers.ReadValue(record, 11)
                classification = DataHelpers.ReadValue(record, 12)
                poNumber = DataHelpers.ReadValue(record, 13)
                narrativeLine = DataHelpers.ReadValue(record, 14)
                netAmount = DataHelpers.ReadValue(record, 15)
                quantity = DataHelpers.ReadValue(record, 16)
                agencyAmount = DataHelpers.ReadValue(record, 17)
                vat = DataHelpers.ReadValue(record, 18)
                publication = DataHelpers.ReadValue(record, 19)
                dateOfInsert = DataHelpers.ReadValue(record, 20)
                operatorFromSQL = DataHelpers.ReadValue(record, 21)
                salesRep = DataHelpers.ReadValue(record, 22)

            Catch ex As InvalidCastException
                ' Only cast failures are rewrapped with this hint; any other exception from
                ' ReadValue or the record passes out unchanged.
                Throw New InvalidCastException("The SQL result could not be cast to one of the expected types. Check your SQL and make sure all fields are present and in the right order.")
            End Try
        End Sub

        Public Property urn As Integer
            Get
                Return _urn
            End Get
            Set(value As Integer)
                _urn = value
            End Set
        End Property

        Public Property lineId As Integer
            Get
                Return _lineId
            End Get
            Set(value As Integer)
                _lineId = value
            End Set
        End Property

        Public Property financeAccount As String
            Get
                Return _financeAccount
            End Get
            Set(value As String)
                _financeAccount = value
            End Set
        End Property

        Public Property custId As Integer
            Get
                Return _custId
            End Get
            Set(value As Integer)
                _custId = value
            End Set
        End Property

        Public Property company As String
            Get
                Return _company
            End Get
            Set(value As String)
                _company = value
            End Set
        End Property

        Public Property addressOne As String
            Get
                Return _addressOne
            End Get
            Set(value As String)
                _addressOne = value
            End Set
        End Property

        Public Property addressTwo As String
            Get
                Return _addressTwo
            End Get
            Set(value As String)
                _addressTwo = value
            End Set
        End Property

        Public Property addressThree As String
            Get
                Return _addressThree
            End Get
            Set(value As String)
                _addressThree = value
            End Set
        End Property

        Public Property addressFour As String
            Get
                Return _addressFour
            End Get
            Set(value As String)
                _addressFour = value
            End Set
        End Property

        Public Property addressFive As String
            Get
                Return _addressFive
            End Get
            Set(value As String)
                _addressFive = value
            End Set
        End Property

        Public Property email As String
            Get
                Return _email
            End Get
            Set(value As String)
                _email = value
            End Set
        End Property

        Public Property payType As String
            Get
                Return _payType
            End Get
            Set(value As String)
                _payType = value
            End Set
        End Property

        Public Property classification As Integer
            Get
                Return _classification
            End Get
            Set(value As Integer)
                _classification = value
            End Set
        End Property

        Public Property poNumber As String
            Get
                Return _poNumber
            End Get
            Set(value As String)
                _poNumber = value
            End Set
        End Property

        Public Property narrativeLine As String
            Get
                Return _narrativeLine
            End Get
            Set(value As String)
                _narrativeLine = value
            End Set
        End Property

        Public Property netAmount As Decimal
            Get
                Return _netAmount
            End Get
            Set(value As Decimal)
                _netAmount = value
            End Set
        End Property

        Public Property quantity As String
            Get
                Return _quantity
            End Get
            Set(value As String)
                _quantity = value
            End Set
        End Property

        Public Property agencyAmount As Decimal
            Get
                Return _agencyAmount
            End Get
            Set(value As Decimal)
                _agencyAmount = value
            End Set
        End Property

        Public Property vat As String
            Get
                Return _vat
            End Get
            Set(value As String)
                _vat = value
            End Set
        End Property

        Public Property publication As String
            Get
                Return _publication
            End Get
            Set(value As String)
                _publication = value
            End Set
        End Property

        Public Property dateOfInsert As Date
            Get
                Return _dateOfInsert
            End Get
            Set(value As Date)
                _dateOfInsert = value
            End Set
        End Property

        Public Property operatorFromSQL As String
            Get
                Return _operatorFromSQL
            End Get
            Set(value As String)
                _operatorFromSQL = value
            End Set
        End Property

        Public Property salesRep As String
            Get
                Return _salesRep
            End Get
            Set(value As String)
                _salesRep = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the prefix, then classification as text, then an optional suffix. For
        ''' publication "AMPDB", classification 5 and payType "TRP" the result is "AMP5TRP"; with
        ''' any other payType it is "AMP5".
        ''' </summary>
        Friend Function buildIxnorexStockCode() As String
            ' Overwritten by TryGetValue. On a miss the method throws, so this empty starting
            ' value is never returned.
            Dim stockCode = String.Empty
            Dim paperTypeSuffix As Object

            ' The lookup is case sensitive, so "ampdb" misses. A publication of Nothing makes
            ' TryGetValue throw ArgumentNullException before the logging branch runs.
            If Not _prefixesByPublication.TryGetValue(publication, stockCode) Then
                Dim msg = "Found unhandled publication value: " & publication & " - If this publication code should be handled, add it to the dictionary code exists in"
                ' The miss is logged with event id 48030 before throwing, so it is recorded even
                ' if a caller catches the exception.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, msg, 48030, 0, 0)
                Throw New NotImplementedException(msg)
            End If

            ' The suffix depends on payType, not publication. IIf evaluates both branches and
            ' returns Object, which is why the variable is Object; & turns it back into text.
            paperTypeSuffix = IIf(payType = "TRP", "TRP", String.Empty)

            ' & turns the Integer classification into its decimal text, so prefix "TP" with
            ' classification 12 and no suffix gives "TP12".
            Return stockCode & classification & paperTypeSuffix
        End Function

        ''' <summary>
        ''' Shared factory that forwards the record to the Friend constructor, so callers can build
        ''' a line through a method rather than New.
        ''' </summary>
        Friend Shared Function callConstructor(record As IDataRecord) As IxnorexOrderLineTO
            Return New IxnorexOrderLineTO(record)
        End Function

        Friend Function toSageInvoice() As SalesInvoiceFunctions.Invoice
            Dim sageInvoice As SalesInvoiceFunctions.Invoice
            Dim invoiceTemplate As Object = ResourceFileIO.LoadObject("")

            sageInvoice = Nothing

            Return sageInvoice
        End Function

        ''' <summary>
        ''' A line displays as its line id; lineId 42 shows as "42".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return lineId.ToString
        End Function

    End Class

End Module


Namespace My
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.1.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance, wrapped by Synchronized so that settings access from several
        ''' threads is serialized. Default hands this instance out.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        ''' <summary>
        ''' Set once the Shutdown handler is attached, so Default adds it only once.
        ''' </summary>
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
            ' Settings are saved at shutdown only when the application's SaveMySettingsOnExit flag
            ' is on at that moment.
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   ' Checked before and again inside the lock, so concurrent first calls to
                   ' Default cannot attach the handler twice, and later calls skip the lock.
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
