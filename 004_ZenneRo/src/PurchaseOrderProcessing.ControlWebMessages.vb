' Defines the serializable messages exchanged with the web app for purchase order control, plus a
' helper that reverses the recorded deliveries on a purchase order. A request carries licence,
' company and PO identifiers, the PO version, an email address and optional new splits. A response
' reports success, an error message, and approval and rejection links with a validity flag. The
' cancellation helper is built from a PO, the acting user's rights and the system settings. Its
' cancelDeliveries rewrites the PO object, while cancelDeliveriesInSage hands the work to the PO
' itself.
Imports ZenneRo.PurchaseOrderFunctions
Imports System.Reflection

Partial Module PurchaseOrderProcessing

    <Serializable>
    <Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Class PurchaseOrderControlWebRequest

        ''' <summary>
        ''' Defaults to 10 when the sender does not set it.
        ''' </summary>
        Public Property version As Integer = 10
        Public Property messageType As String
        Public Property licenceId As Integer
        Public Property companyId As Integer
        Public Property poId As Integer
        Public Property poVersion As Integer
        Public Property emailAddress As String
        Public Property awaitingAuthorisationInGroupId As Integer

        ''' <summary>
        ''' Stays Nothing unless splits are supplied, so readers must check for Nothing rather than
        ''' for an empty list.
        ''' </summary>
        Public Property newSplits As List(Of NewSplit) = Nothing

        Public Property invalidateLinksForAllPoVersions As Boolean = False

    End Class

    <Serializable>
    <Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class PurchaseOrderControlWebResponse
        Implements WebappMessageProcessing.IWebResponseMessage

        Public Property operationSucceeded As Boolean Implements WebappMessageProcessing.IWebResponseMessage.operationSucceeded
        Public Property errorMessage As String Implements WebappMessageProcessing.IWebResponseMessage.errorMessage
        Public Property linksValid As Boolean
        Public Property approvalLink As String
        Public Property rejectionLink As String

    End Class

    <Serializable>
    <Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class PurchaseOrderDeliveryCancellation

        ''' <summary>
        ''' Leaves every property Nothing, so cancelDeliveries must not run on such an instance
        ''' until thePo, userRights and theSystemSettings are set, because it dereferences all
        ''' three.
        ''' </summary>
        Public Sub New()

        End Sub

        Friend Sub New(thePo As PurchaseOrderFunctions.PurchaseOrder,
                       userRights As PurchaseOrderFunctions.PurchaseOrderUserRights,
                       theSystemSettings As PurchaseOrderFunctions.PocSystemSettings)
            Me.thePo = thePo
            Me.userRights = userRights
            Me.theSystemSettings = theSystemSettings
        End Sub

        Public Property thePo As PurchaseOrder

        Private Property userRights As PurchaseOrderUserRights

        Private Property theSystemSettings As PocSystemSettings

        ''' <summary>
        ''' Does nothing when the PO has no deliveries list. Otherwise it marks the existing
        ''' deliveries cancelled and builds one new delivery, stamped with the acting user and the
        ''' current time, whose lines negate each line item's delivered quantity.
        ''' </summary>
        Friend Sub cancelDeliveries()

            If thePo.deliveries IsNot Nothing Then
                thePo.markAllDeliveriesCancelled()

                Dim d As New PurchaseOrderFunctions.PoDelivery(thePo.id, userRights.emailAddress, userRights.getName(),
                                                               userRights.getInitials(), Now(), Now())
                d.supplierGrn = "Deliveries Cancelled"
                d.markDeliveryCancelled()

                ' For example, a line at index 2 with 3 delivered gets a delivery line (2, -3),
                ' while lines with zero or negative delivered quantity get none.
                For i = 0 To thePo.lineItems.Count - 1
                    Dim totalQtyAlready As Decimal = thePo.lineItems(i).QTY_DELIVERED
                    If Decimal.Compare(totalQtyAlready, 0) > 0 Then
                        Dim dl As New PurchaseOrderFunctions.PoDeliveryLine(i, -totalQtyAlready)
                        d.lines.Add(dl)
                    End If
                    d.orderComplete = False
                Next
                thePo.orderComplete = False

                ' Since orderComplete was just cleared, the delivery is recorded only when at
                ' least one reversing line was added.
                If d.lines.Count > 0 Or thePo.orderComplete Then
                    thePo.recordDelivery(d, True, theSystemSettings)
                End If

                ' With automatic ordering, STATUS becomes 2 and each line's allocated and despatch
                ' quantities become the undelivered remainder, read after recording; 10 ordered
                ' with 4 delivered gives 6. Otherwise STATUS becomes 0 and both quantities are
                ' zeroed.
                If theSystemSettings.automaticallyOrderNewPOs Then
                    thePo.STATUS = 2
                    For Each li In thePo.lineItems
                        Dim itemNotYetDelivered = li.QTY_ORDER - li.QTY_DELIVERED
                        li.QTY_ALLOCATED = itemNotYetDelivered
                        li.QTY_DESPATCH = itemNotYetDelivered
                    Next
                Else
                    thePo.STATUS = 0
                    For Each li In thePo.lineItems
                        Dim itemNotYetDelivered = li.QTY_ORDER - li.QTY_DELIVERED
                        li.QTY_ALLOCATED = 0
                        li.QTY_DESPATCH = 0
                    Next
                End If
                thePo.poStatus = "DELIVERIES CANCELLED"

            End If

        End Sub

        ''' <summary>
        ''' Delegates entirely to the PO and does not call cancelDeliveries, so callers decide the
        ''' order of the two.
        ''' </summary>
        Friend Sub cancelDeliveriesInSage()
            thePo.cancelDeliveriesInSage()
        End Sub

    End Class

End Module
