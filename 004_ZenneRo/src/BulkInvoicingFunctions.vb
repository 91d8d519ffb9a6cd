' Defines the data carried by bulk-invoicing requests and responses, plus small lookup and
' conversion helpers around it. A request carries a command with optional site, route, year, month
' and collection data, and its constructor tags it as a BULK_INVOICING message. The response
' returns lists of sites, routes and collections with a success flag and error text. Route and
' BinSite each keep one shared list that setRoutes or setSites must fill before any of their
' lookups run, because every lookup enumerates it directly. Each BinCollection owns per-day
' CollectionSite entries, whose BinStatus converts to and from display text through GetStatusText
' and ParseBinStatus.
Imports AdvantageCommonCode
Imports System.Text

Imports server = AdvantageCommonCode.ServerModule1
Module BulkInvoicingFunctions

    ''' <summary>
    ''' This is badly structured and should be OO but it pre-dates my current and much improved understanding of OO in vb.net and the complications that the
    ''' JSON transfers would bring.
    ''' 
    ''' Please don't extend or TrueColour In this file.
    ''' </summary>
    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class BulkInvoicingRequestMessage
        Inherits ServerJsonManipulation.BasicRequestMessage

#Region "Properties"
        Public Property version As Integer = 1
        Public Property command As String
        Public site As BinSite = Nothing
        Public siteExistsAlready As Boolean = False
        Public route As Route = Nothing
        Public routeExistsAlready As Boolean = False
        Public year As Integer
        Public month As Integer
        Public collection As BinCollection = Nothing
        Public collections As List(Of BinCollection) = Nothing
        Public invoices As List(Of SalesInvoiceFunctions.Invoice) = Nothing

#End Region

        Public Sub New()
            MyBase.New()
            ' MyBase.New must run first in a VB constructor. The type is set after it, so every
            ' instance is tagged BULK_INVOICING without the caller doing it.
            MyBase.messageType = ServerCommunication.MessageTypes.BULK_INVOICING
        End Sub

    End Class
    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class BulkInvoicingResponseMessage

#Region "Properties"
        Public Property sites As List(Of BinSite) = Nothing
        Public Property routes As List(Of Route) = Nothing
        Public Property collections As List(Of BinCollection) = Nothing
        ''' <summary>
        ''' Both start as failure with no text, so a response that is never filled in reads as not
        ''' succeeded.
        ''' </summary>
        Public operationSucceeded As Boolean = False
        Public errorMessage As String = Nothing
#End Region

    End Class
    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class Route

#Region "Static Collection stuff"

        ''' <summary>
        ''' Shared by all Route instances and Nothing until setRoutes runs. Every lookup below
        ''' enumerates it with For Each, so calling one first raises a NullReferenceException.
        ''' </summary>
        Private Shared routes As List(Of Route) = Nothing

        ''' <summary>
        ''' Stores the caller's list reference itself, so later changes the caller makes to that
        ''' list show through the lookups.
        ''' </summary>
        Friend Shared Sub setRoutes(newRoutes As List(Of Route))
            routes = newRoutes
        End Sub
        Friend Shared Function getRoutes() As List(Of Route)
            Return routes
        End Function
        ''' <summary>
        ''' True when some other route already uses the name; the route whose id equals
        ''' existingObjectId is skipped, so re-saving a route with its own name is not a clash.
        ''' Example: routes 1 "North" and 2 "South": nameExists("North", 1) is False,
        ''' nameExists("North", 2) is True. Pass an id no route has to check against all of them.
        ''' </summary>
        Friend Shared Function nameExists(nameToCheck As String, existingObjectId As Integer)
            Dim recordExists As Boolean = False
            For Each existingObject As Route In routes
                If existingObject.name = nameToCheck And (existingObject.id <> existingObjectId) Then
                    recordExists = True
                    Exit For
                End If
            Next
            Return recordExists
        End Function
        ''' <summary>
        ''' Returns the first route with the id, and throws RecoverableException instead of
        ''' returning Nothing. Callers need no null check but must handle the exception.
        ''' </summary>
        Friend Shared Function getRouteById(routeIdToFind As Integer) As Route
            For Each foundRoute As Route In routes
                If foundRoute.id = routeIdToFind Then
                    Return foundRoute
                End If
            Next
            Throw New RecoverableException("Route id " & routeIdToFind & " not found")
        End Function
        ''' <summary>
        ''' Works like getRouteById but matches on name; if names repeat, the earliest route in the
        ''' list wins.
        ''' </summary>
        Friend Shared Function getRouteByName(routeNameToFind As String) As Route
            For Each foundRoute As Route In routes
                If foundRoute.name = routeNameToFind Then
                    Return foundRoute
                End If
            Next
            Throw New RecoverableException("Route name " & routeNameToFind & " not found")
        End Function
        ''' <summary>
        ''' A Route turns into its name wherever it is converted to a string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.name
        End Function

#End Region

#Region "Properties"

        Public Property id As Integer
        Public Property name As String
        ''' <summary>
        ''' New routes start inactive unless this is set.
        ''' </summary>
        Public Property active As Boolean = False

#End Region

    End Class

    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class BinSite

#Region "Static Collection stuff"

        ''' <summary>
        ''' Shared cache like Route.routes: Nothing until setSites runs, which every lookup below
        ''' needs first.
        ''' </summary>
        Private Shared sites As List(Of BinSite) = Nothing

        Friend Shared Sub setSites(newSites As List(Of BinSite))
            sites = newSites
        End Sub
        Friend Shared Function getSites() As List(Of BinSite)
            Return sites
        End Function
        ''' <summary>
        ''' Duplicate-ref check with the same self-exclusion as Route.nameExists: only a match on a
        ''' site whose id differs from existingObjectId counts.
        ''' </summary>
        Friend Shared Function refExists(refToCheck As String, existingObjectId As Integer)
            Dim recordExists As Boolean = False
            For Each existingObject As BinSite In sites
                If existingObject.ref = refToCheck And (existingObject.id <> existingObjectId) Then
                    recordExists = True
                    Exit For
                End If
            Next
            Return recordExists
        End Function

        Friend Function getAddress() As String
            Dim sb As New StringBuilder
            If Me.address1 <> String.Empty Then
                sb.Append(Me.address1)
            End If
            If Me.address2 <> String.Empty Then
                ' Checking the builder length puts ", " only between kept lines, so no leading
                ' comma appears when address1 was empty.
                If sb.Length > 0 Then
                    sb.Append(", ")
                End If
                sb.Append(Me.address2)
            End If
            If Me.address3 <> String.Empty Then
                If sb.Length > 0 Then
                    sb.Append(", ")
                End If
                sb.Append(Me.address3)
            End If
            If Me.address4 <> String.Empty Then
                If sb.Length > 0 Then
                    sb.Append(", ")
                End If
                sb.Append(Me.address4)
            End If
            If Me.address5 <> String.Empty Then
                If sb.Length > 0 Then
                    sb.Append(", ")
                End If
                sb.Append(Me.address5)
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' First site with the id wins; if none has it, a RecoverableException is thrown rather
        ''' than Nothing returned.
        ''' </summary>
        Friend Shared Function getSiteById(siteIdToFind As Integer) As BinSite
            For Each foundSite As BinSite In sites
                If foundSite.id = siteIdToFind Then
                    Return foundSite
                End If
            Next
            Throw New RecoverableException("Site id " & siteIdToFind & " not found")
        End Function
        ''' <summary>
        ''' Lookup by ref; if refs repeat in the list, the earliest site is returned.
        ''' </summary>
        Friend Shared Function getSiteByRef(siteRefToFind As String) As BinSite
            For Each foundSite As BinSite In sites
                If foundSite.ref = siteRefToFind Then
                    Return foundSite
                End If
            Next
            Throw New RecoverableException("Site ref " & siteRefToFind & " not found")
        End Function

#End Region

#Region "Properties"

        Public id As Integer
        Public Property ref As String
        Public Property name As String
        Public Property address1 As String
        Public Property address2 As String
        Public Property address3 As String
        Public Property address4 As String
        Public Property address5 As String
        Public Property poNumber As String
        Public Property invoicingMode As InvoicingMode
        Public Property accountRef As String
        Public Property products As List(Of ProductPrice) = Nothing

#End Region

    End Class

    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class BinCollection

#Region "Properties"
        Public Property id As Integer
        Public Property year As Integer
        Public Property month As Integer
        Public Property routeId As Integer
        Public Property siteId As Integer
        Public Property productCode As String = Nothing
        Public Property price As Decimal
        Public Property flatFee As Boolean = False
        Public Property invoicesCreated As Boolean = False
        ''' <summary>
        ''' getCollectionSiteForDayInMonth returns the first entry for a day, so a repeated
        ''' DayInMonth hides the later entries.
        ''' </summary>
        Public Property siteCollections As List(Of CollectionSite) = Nothing
        Public Property siteCollectionsToBeDeleted As List(Of Integer) = Nothing
#End Region

        ''' <summary>
        ''' Shared and given the collection as an argument. Throws a RecoverableException with no
        ''' message both when siteCollections is Nothing and when no entry has the day, so callers
        ''' cannot tell those cases apart. Example: entries for days 1 and 15; day 15 returns the
        ''' second entry, day 2 throws.
        ''' </summary>
        Friend Shared Function getCollectionSiteForDayInMonth(theCollection As BinCollection, ByVal dayInMonth As Integer) As CollectionSite
            If theCollection.siteCollections IsNot Nothing Then
                For Each site As CollectionSite In theCollection.siteCollections
                    If site.DayInMonth = dayInMonth Then
                        Return site
                    End If
                Next
            End If
            Throw New RecoverableException
        End Function

    End Class

    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class CollectionSite

#Region "Properties"
        ''' <summary>
        ''' All counts start at zero and Status at BLANK, so a new entry reads as a day with nothing
        ''' recorded.
        ''' </summary>
        Public Property id As Integer = 0
        Public Property CollectionId As Integer = 0
        Public Property DayInMonth As Integer = 0
        Public Property CollectedBins As Integer = 0
        Public Property CollectedWeight As Integer = 0
        Public Property AbsentBins As Integer = 0
        Public Property AbsentWeight As Integer = 0
        Public Property Status As BinStatus = BinStatus.BLANK
        ''' <summary>
        ''' Friend, unlike the other properties, so code outside this assembly can neither read nor
        ''' set it.
        ''' </summary>
        Friend Property toBeDeleted As Boolean = False
#End Region

    End Class
    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Class ProductPrice

#Region "Properties"
        Public Property productCode As String = Nothing
        Public Property price As Decimal = 0
#End Region

    End Class

    ''' <summary>
    ''' Members take implicit values 0 and 1, so an unset BinSite.invoicingMode holds PER_UNIT.
    ''' </summary>
    Public Enum InvoicingMode
        PER_UNIT
        FLAT_MONTHLY_FEE
    End Enum
    <System.Serializable()>
    <Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
    Public Enum BinStatus
        ''' <summary>
        ''' Numbers are explicit and do not follow declaration order. Reordering members changes
        ''' nothing, but renumbering changes the integer that any cast of the enum gives. BLANK at 0
        ''' is what an unset status holds.
        ''' </summary>
        BLANK = 0
        NO_BINS = 4
        EMPTY = 3
        CONTAMINATED = 1
        NO_ACCESS = 2
        NO_COLLECTION = 5
        DAMAGED_BIN = 6
    End Enum
    ''' <summary>
    ''' Maps each named status to its label and BLANK to an empty string. Case Else is reached only
    ''' by numbers with no member, such as CType(7, BinStatus), which are labelled "Collected".
    ''' </summary>
    Friend Function GetStatusText(s As BinStatus) As String

        Dim retString As String

        Select Case s
            Case BinStatus.BLANK
                retString = String.Empty
            Case BinStatus.NO_BINS
                retString = "No Bins"
            Case BinStatus.EMPTY
                retString = "Empty"
            Case BinStatus.CONTAMINATED
                retString = "Contaminated"
            Case BinStatus.NO_ACCESS
                retString = "No access"
            Case BinStatus.NO_COLLECTION
                retString = "No collection"
            Case BinStatus.DAMAGED_BIN
                retString = "Damaged bin"
            Case Else
                retString = "Collected"
        End Select

        Return retString

    End Function
    ''' <summary>
    ''' Reverses GetStatusText for the named statuses, matching case-insensitively through ToLower,
    ''' so "No Access" and "NO ACCESS" both give NO_ACCESS. Nothing and empty text give BLANK.
    ''' </summary>
    Friend Function ParseBinStatus(s As String) As BinStatus

        Dim retStatus As BinStatus = BinStatus.BLANK

        If s Is Nothing Then
            Return retStatus
        End If

        Select Case s.ToLower
            Case String.Empty
                retStatus = BinStatus.BLANK
            Case "contaminated"
                retStatus = BinStatus.CONTAMINATED
            Case "no access"
                retStatus = BinStatus.NO_ACCESS
            Case "empty"
                retStatus = BinStatus.EMPTY
            Case "no bins"
                retStatus = BinStatus.NO_BINS
            Case "no collection"
                retStatus = BinStatus.NO_COLLECTION
            Case "damaged bin"
                retStatus = BinStatus.DAMAGED_BIN
            ' Any other text throws, including the "Collected" label that GetStatusText can
            ' produce and text with stray spaces such as " empty".
            Case Else
                Throw New RecoverableException("Can't convert '" & s & "' to BinStatus enumeration.")
        End Select

        Return retStatus

    End Function


End Module
