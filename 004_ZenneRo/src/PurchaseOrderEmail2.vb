' Builds the subject, HTML body and recipient lists for the emails sent about a purchase order.
' Each shared Create… factory makes an instance through the private constructor, which starts the
' body with a header block. The factory then appends text for its kind of email, usually including
' the order's detail table from getPurchaseOrderHtmlIfForInternalUseOrAuthentication. It fills the
' recipients from the authorising group's users, from the person who raised the order, or from
' users in the configured notification groups. Callers read the finished message through the
' Friend getters. Text fragments come from StringTable lookups, and free-text order fields such as
' names, addresses and messages are passed through encodeHtml before insertion.
Imports AdvantageCommonCode.Licencing
Imports System.Text
Imports ZenneRo.PurchaseOrderFunctions

''' <summary>
''' Holds one composed message; instances come only from the shared factories below, because the
''' constructor is private.
''' </summary>
Public NotInheritable Class PurchaseOrderEmail2
    ''' <summary>
    ''' Set by each factory, and some factories append to it later, for example when an order was
    ''' edited by an admin. It stays Nothing if no branch assigns it.
    ''' </summary>
    Private _subject As String
    ''' <summary>
    ''' Shared builder that every factory appends to in order, so the order of the Append calls is
    ''' the order of the rendered message.
    ''' </summary>
    Private _body As StringBuilder
    ''' <summary>
    ''' A set, so a recipient label added by several loops, or a user who appears twice, is kept
    ''' once; labels are joined from a name and an address with table fragments.
    ''' </summary>
    Private _recipients As HashSet(Of String)
    ''' <summary>
    ''' A list of the authorising users' plain labels, in query order, duplicates kept; only
    ''' CreatePurchaseOrderEmail fills it.
    ''' </summary>
    Private _plainRecipients As List(Of String)
    ''' <summary>
    ''' Starts empty; CreatePurchaseOrderEmail may replace the whole list with the order's local
    ''' attachment file names.
    ''' </summary>
    Private _attachmentNames As List(Of String)

    ''' <summary>
    ''' Clears every field first, then gives each one a fresh empty collection, so after
    ''' construction no getter returns Nothing except GetSubject.
    ''' </summary>
    Private Sub New()
        SetSubject(Nothing)
        SetBody(Nothing)
        SetRecipients(Nothing)
        SetPlainRecipients(Nothing)
        SetAttachmentNames(Nothing)
        ' These assignments replace the Nothing values set just above; factories call
        ' GetBody().Append and GetRecipients().Add without null checks, so they must run before
        ' the header is appended.
        SetBody(New StringBuilder())
        SetRecipients(New HashSet(Of String))
        SetPlainRecipients(New List(Of String))
        SetAttachmentNames(New List(Of String))

        'Prepended to the mail text
        Dim header As String = StringTable.GetString(-54515766)
        ' The header goes into the body before any factory text, so every message starts with it;
        ' the call passes Nothing as the second argument.
        GetBody().Append(Email.BuildHtmlMessage(header, Nothing))
    End Sub

    Friend Function GetSubject() As String
        Return _subject
    End Function

    Friend Sub SetSubject(value As String)
        _subject = value
    End Sub

    ''' <summary>
    ''' Returns the live builder rather than a copy, which is how factories and callers add text to
    ''' the message in place.
    ''' </summary>
    Friend Function GetBody() As StringBuilder
        Return _body
    End Function

    Friend Sub SetBody(value As StringBuilder)
        _body = value
    End Sub

    ''' <summary>
    ''' Returns the live set, so Add calls made through this getter change this message's recipients
    ''' directly.
    ''' </summary>
    Friend Function GetRecipients() As HashSet(Of String)
        Return _recipients
    End Function

    Friend Sub SetRecipients(value As HashSet(Of String))
        _recipients = value
    End Sub

    Friend Function GetPlainRecipients() As List(Of String)
        Return _plainRecipients
    End Function

    Friend Sub SetPlainRecipients(value As List(Of String))
        _plainRecipients = value
    End Sub

    ''' <summary>
    ''' Gives the list currently held; after CreatePurchaseOrderEmail runs, this may be the list
    ''' produced by the order rather than the empty one made in the constructor.
    ''' </summary>
    Friend Function GetAttachmentNames() As List(Of String)
        Return _attachmentNames
    End Function

    Friend Sub SetAttachmentNames(value As List(Of String))
        _attachmentNames = value
    End Sub

    ''' <summary>
    ''' Builds the request, urgent or document-attached email. The steps run in this order: opening,
    ''' type-specific introduction and subject, admin-edit subject marker, missing-documents list,
    ''' detail table, closing, decision digest wrapper, recipients, then attachments. The detail
    ''' table is built with budget warnings on, and the authorising group's users are looked up by
    ''' the group id the order is awaiting.
    ''' </summary>
    Friend Shared Function CreatePurchaseOrderEmail(
                           _purchaseOrder As PurchaseOrder,
                           _systemSettings As PocSystemSettings,
                           _purchaseOrderEmailType As PurchaseOrderEmailType,
                           _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()


        ' Only the URGENT_EMAIL case sets this; later it decides whether the person who raised the
        ' order is also added as a recipient.
        Dim urgentEmail As Boolean = False

        'First part of message (different for DOCUMENT_ATTACHED_NOTIFICATION)
        If _purchaseOrderEmailType <> PurchaseOrderEmailType.DOCUMENT_ATTACHED_NOTIFICATION Then
            ' The opening fragments are skipped for DOCUMENT_ATTACHED_NOTIFICATION, and the
            ' closing fragment after the detail table is skipped for that type under the same
            ' test.
            _pocMailObject.GetBody().Append(StringTable.GetString(-54516188))
            _pocMailObject.GetBody().Append(StringTable.GetString(-54516102))
        End If

        'Introduce (or reintroduce) the PO to the recipient, depending upon the type of email
        Select Case _purchaseOrderEmailType
            ' Any type value with no Case here appends no introduction and leaves the subject
            ' Nothing, apart from the admin-edit marker that can follow.
            Case PurchaseOrderEmailType.REQUEST_EMAIL
                ' Subject is a prefix, the raiser's name and the supplier suffix. If the supplier
                ' lookup fails, the suffix is Nothing, and the concatenation then adds nothing for
                ' it.
                _pocMailObject.SetSubject(StringTable.GetString(-54516085) & _purchaseOrder.raisedByName & generateSubjectLineSuffix(_purchaseOrder))
                ' Version 1 gets one middle fragment; any other version gets a different one, and
                ' its subject is replaced by a fixed string without the name or supplier suffix.
                If _purchaseOrder.poVersion = 1 Then
                    _pocMailObject.GetBody().Append(StringTable.GetString(-54515988) & _purchaseOrder.id & StringTable.GetString(-54516030) & encodeHtml(_purchaseOrder.raisedByEmailAddress) & StringTable.GetString(-54516445))
                Else
                    _pocMailObject.GetBody().Append(StringTable.GetString(-54515988) & _purchaseOrder.id & StringTable.GetString(-54516450) & encodeHtml(_purchaseOrder.raisedByEmailAddress) & StringTable.GetString(-54516445))
                    _pocMailObject.SetSubject(StringTable.GetString(-54516367))
                End If
            ' The urgent subject adds a closing fragment after the suffix, and the body names the
            ' raiser as well as their address; both are HTML-encoded.
            Case PurchaseOrderEmailType.URGENT_EMAIL
                _pocMailObject.SetSubject(StringTable.GetString(-54516397) & _purchaseOrder.raisedByName & generateSubjectLineSuffix(_purchaseOrder) & StringTable.GetString(-54298159))
                _pocMailObject.GetBody().Append(StringTable.GetString(-54516322) & _purchaseOrder.id & StringTable.GetString(-54516236) & encodeHtml(_purchaseOrder.raisedByName) & StringTable.GetString(-54265421) & encodeHtml(_purchaseOrder.raisedByEmailAddress) & StringTable.GetString(-54516274))
                urgentEmail = True
            ' This type has a fixed subject and a one-line body that mentions only the order id;
            ' the opening and closing fragments are omitted as noted above.
            Case PurchaseOrderEmailType.DOCUMENT_ATTACHED_NOTIFICATION
                _pocMailObject.SetSubject(StringTable.GetString(-54516676))
                _pocMailObject.GetBody().Append(StringTable.GetString(-54516718) & _purchaseOrder.id & StringTable.GetString(-54516445))
        End Select

        'Flag if the PO has been edited by an admin
        If _purchaseOrder.isAdminEdit Then _pocMailObject.SetSubject(_pocMailObject.GetSubject() & StringTable.GetString(-54516649))

        'List any documents that have not been downloaded, if appropriate
        If _systemSettings.includeAttachmentsOnRequestEmails AndAlso _purchaseOrder.documents IsNot Nothing AndAlso _purchaseOrder.documents.Count > 0 Then
            ' Needs includeAttachmentsOnRequestEmails and at least one document. The heading
            ' fragment is appended even if every document is present, when
            ' GetMissingDocumentsMessage returns an empty string.
            _pocMailObject.GetBody().Append(StringTable.GetString(-54516549))
            _pocMailObject.GetBody().Append(GetMissingDocumentsMessage(_purchaseOrder))
        End If

        'Main body of the PO email
        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, True, _sagePoCompanyNumber, Nothing))

        'End of message
        If _purchaseOrderEmailType <> PurchaseOrderEmailType.DOCUMENT_ATTACHED_NOTIFICATION Then _pocMailObject.GetBody().Append(StringTable.GetString(-54516600))

        'Decision Digest Block
        Dim decisionDigestString As String = Nothing
        ' When the licence does not cover the decision digest operation, the string stays Nothing.
        ' The wrapper fragments on the next line are still appended, with nothing between them.
        If Licence.getLicence.isOperationLicensed(Operation.getOperationById(OperationId.POC_Decision_Digest)) Then
            decisionDigestString = StringTable.GetString(-54516500) & Globals.CurrentCompany.GetId() & StringTable.GetString(-54516953) & _purchaseOrder.id & StringTable.GetString(-54516969)
        End If
        ' This block comes after the detail table, which carries its own digest block under the
        ' same licence test, so a licensed request email contains both.
        _pocMailObject.GetBody().Append(StringTable.GetString(-54516879) & decisionDigestString & StringTable.GetString(-54516762))

        'Authorising Users
        Dim authoringUsersWithNumbervalue As List(Of ItemSummary) = getPurchaseOrderTotalsForPurchaseOrderUsers(_purchaseOrder.awaitingAuthorisationInGroup, _sagePoCompanyNumber)
        ' One recipient per user in the awaiting-authorisation group, labelled with
        ' FormatLabel(True); if the query returns no rows, no one is added here and the lookup
        ' logs a critical entry.
        For Each currentUser As ItemSummary In authoringUsersWithNumbervalue
            Dim _userString As String = currentUser.FormatLabel(True)
            _pocMailObject.GetRecipients().Add(_userString)
        Next

        ' Urgent emails also go to the raiser, whose label is built from the same fragments used
        ' in the other factories; the set drops it if an identical label is already present.
        If urgentEmail Then _pocMailObject.GetRecipients().Add(_purchaseOrder.raisedByName & StringTable.GetString(-54299025) & _purchaseOrder.raisedByEmailAddress & StringTable.GetString(-54299034))

        ' A second pass over the same users builds the plain labels with FormatLabel(False); the
        ' raiser is never added to this list, even for urgent emails.
        For Each currentUser As ItemSummary In authoringUsersWithNumbervalue
            Dim _plainUserString As String = currentUser.FormatLabel(False)
            _pocMailObject.GetPlainRecipients().Add(_plainUserString)
        Next

        'If attaching the docs to the PO we should make sure that they are downloaded before proceeding
        If (_systemSettings.includeAttachmentsOnRequestEmails Or _systemSettings.attachDocumentsToEmailsSentToSupplier Or _systemSettings.attachDocumentsToEmailsSentToUser) AndAlso _purchaseOrder.documents IsNot Nothing AndAlso _purchaseOrder.documents.Count > 0 Then
            ' Runs when any of the three attachment settings is on and documents exist, a wider
            ' test than the one for the missing-documents list. Downloads are queued before the
            ' file names are read.
            WebappMessageProcessing.EnqueueAttachmentDownloads(_purchaseOrder, _sagePoCompanyNumber)

            Dim result = _purchaseOrder.getLocalAttachmentFilenameList()
            ' Replaces the empty list from the constructor; when the condition fails, the
            ' attachment names stay empty.
            _pocMailObject.SetAttachmentNames(result)
        End If

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Returns an HTML list of the order's documents that are not marked downloaded or whose local
    ''' file does not exist. Example: with three documents where one is downloaded and on disk, one
    ''' is marked downloaded but its file is gone, and one is not downloaded, the heading is written
    ''' once, followed by two items and the closing fragment. No return type is declared, so the
    ''' result is typed Object.
    ''' </summary>
    Friend Shared Function GetMissingDocumentsMessage(_purchaseOrder As PurchaseOrder)
        Dim stringbuilder As New StringBuilder
        If _purchaseOrder.documents IsNot Nothing Then
            For Each _attachedDocument As AdvantageCommonCode.TransportClasses.AttachedDocument In _purchaseOrder.documents
                ' The path is resolved for every document, because the file-existence check
                ' applies even to documents marked downloaded.
                Dim localFilename As String = WebappMessageProcessing.GetDocumentPath(_attachedDocument)
                If Not _attachedDocument.fileDownloaded OrElse Not IO.File.Exists(localFilename) Then
                    ' The heading is written only before the first missing document, so an order
                    ' with nothing missing produces an empty string.
                    If stringbuilder.Length = 0 Then
                        stringbuilder.Append(StringTable.GetString(-54516782))
                    End If
                    stringbuilder.Append(StringTable.GetString(-54277671))
                    stringbuilder.Append(encodeHtml(_attachedDocument.name))
                    ' Documents whose download limit has been exceeded get an extra marker inside
                    ' their list item.
                    If _attachedDocument.maxDownloadsExceeded Then stringbuilder.Append(StringTable.GetString(-54517223))
                    stringbuilder.Append(StringTable.GetString(-54277678))
                End If
            Next
        End If
        ' The closing fragment is added only when something was written, so heading and closing
        ' always come as a pair.
        If stringbuilder.Length > 0 Then stringbuilder.Append(StringTable.GetString(-54517131))
        Return stringbuilder.ToString
    End Function

    ''' <summary>
    ''' The email that asks for authorisation. The detail table is rendered without budget warnings,
    ''' recipients are the authorising group's users, and the raiser is always added as well.
    ''' </summary>
    Friend Shared Function CreateAuthorisationRequestEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54517147))

        'Begin Message
        _pocMailObject.GetBody().Append(StringTable.GetString(-54517182) & encodeHtml(_purchaseOrder.raisedByEmailAddress) & StringTable.GetString(-54517091) & _purchaseOrder.id & StringTable.GetString(-54517105))
        ' Passing Nothing for settings makes the detail builder load the stored settings itself,
        ' rather than use the ones this method received.
        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, False, _sagePoCompanyNumber, Nothing))

        'Authorising Users
        Dim authoringUsersWithNumbervalue As List(Of ItemSummary) = getPurchaseOrderTotalsForPurchaseOrderUsers(_purchaseOrder.awaitingAuthorisationInGroup, _sagePoCompanyNumber)
        For Each currentUser As ItemSummary In authoringUsersWithNumbervalue
            Dim _userString As String = currentUser.FormatLabel(True)
            _pocMailObject.GetRecipients().Add(_userString)
        Next
        _pocMailObject.GetRecipients().Add(_purchaseOrder.raisedByName & StringTable.GetString(-54299025) & _purchaseOrder.raisedByEmailAddress & StringTable.GetString(-54299034))

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' The email sent to the raiser on approval. Budget warnings appear in the table unless
    ''' suppressWarningsWhenBudgetsAreExceeded is set.
    ''' </summary>
    Friend Shared Function CreateApprovalEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54517017))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54517443) & _purchaseOrder.id & StringTable.GetString(-54517484))

        ' Adds the same admin-edit marker to the subject as CreatePurchaseOrderEmail does.
        If _purchaseOrder.isAdminEdit Then _pocMailObject.SetSubject(_pocMailObject.GetSubject() & StringTable.GetString(-54516649))

        ' Only a message with visible text is shown. The text is HTML-encoded first, and then one
        ' table fragment is replaced with another, so the replacement works on the encoded text.
        If Not AdvantageCommonCode.ExtensionMethods.isNullEmptyOrWhiteSpace(_purchaseOrder.approvalMessage) Then
            _pocMailObject.GetBody().Append(StringTable.GetString(-54517395) & encodeHtml(_purchaseOrder.approvalMessage).Replace(StringTable.GetString(-54354758), StringTable.GetString(-54517426)) & StringTable.GetString(-54517328))
        End If

        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, Not _systemSettings.suppressWarningsWhenBudgetsAreExceeded, _sagePoCompanyNumber, Nothing))

        ' The raiser is the only recipient of this email.
        _pocMailObject.GetRecipients().Add(_purchaseOrder.raisedByName & StringTable.GetString(-54299025) & _purchaseOrder.raisedByEmailAddress & StringTable.GetString(-54299034))

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Same shape as the approval email, but the detail table never shows budget warnings, and the
    ''' message is wrapped in different fragments.
    ''' </summary>
    Friend Shared Function CreateRejectionEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54517339))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54517443) & _purchaseOrder.id & StringTable.GetString(-54517253))

        If _purchaseOrder.isAdminEdit Then _pocMailObject.SetSubject(_pocMailObject.GetSubject() & StringTable.GetString(-54516649))

        ' Only Nothing is excluded here, so an empty or whitespace rejection message still
        ' produces its wrapper. The replacement fragment differs from the one used for approval.
        If _purchaseOrder.rejectionMessage IsNot Nothing Then
            _pocMailObject.GetBody().Append(StringTable.GetString(-54517296) & encodeHtml(_purchaseOrder.rejectionMessage).Replace(StringTable.GetString(-54354758), StringTable.GetString(-54340310)) & StringTable.GetString(-54517708))
        End If

        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, False, _sagePoCompanyNumber, Nothing))

        _pocMailObject.GetRecipients().Add(_purchaseOrder.raisedByName & StringTable.GetString(-54299025) & _purchaseOrder.raisedByEmailAddress & StringTable.GetString(-54299034))

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Status email sent to the users of the configured notification groups. The settings passed in
    ''' are handed on to the detail builder, so it does not reload them.
    ''' </summary>
    Friend Shared Function CreateOrderStatusEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54517724))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54517662) & _purchaseOrder.id & StringTable.GetString(-54517681))

        ' The order number appears here only when it differs from the table sentinel and
        ' showSagePoNumberInEmails is off. When that setting is on, the detail builder prints the
        ' number instead, so it is shown at most once.
        If _purchaseOrder.ORDER_NUMBER <> StringTable.GetString(-54385856) And Not _systemSettings.showSagePoNumberInEmails Then _pocMailObject.GetBody().Append(StringTable.GetString(-54517532) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54517558))

        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, False, _sagePoCompanyNumber, _systemSettings))

        ' Group members are turned into name and address labels without duplicates; an empty or
        ' missing group list adds no recipients.
        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Identical to CreateOrderStatusEmail apart from its subject and the fragment that follows the
    ''' order id.
    ''' </summary>
    Friend Shared Function CreateOrderStatusReminderEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54517562))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54517662) & _purchaseOrder.id & StringTable.GetString(-54509811))

        If _purchaseOrder.ORDER_NUMBER <> StringTable.GetString(-54385856) And Not _systemSettings.showSagePoNumberInEmails Then _pocMailObject.GetBody().Append(StringTable.GetString(-54517532) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54517558))

        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, False, _sagePoCompanyNumber, _systemSettings))

        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Identical to CreateOrderStatusEmail apart from its subject and the fragment that follows the
    ''' order id.
    ''' </summary>
    Friend Shared Function CreateOrderStatusUpdateEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54509743))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54517662) & _purchaseOrder.id & StringTable.GetString(-54509659))

        If _purchaseOrder.ORDER_NUMBER <> StringTable.GetString(-54385856) And Not _systemSettings.showSagePoNumberInEmails Then _pocMailObject.GetBody().Append(StringTable.GetString(-54517532) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54517558))

        _pocMailObject.GetBody().Append(getPurchaseOrderHtmlIfForInternalUseOrAuthentication(_purchaseOrder, False, _sagePoCompanyNumber, _systemSettings))

        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Sends the result of comparing the searched purchase orders with stored ones to the
    ''' notification groups; the body does not depend on the order passed in.
    ''' </summary>
    Friend Shared Function CreateOrderListEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54509601))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54510030))
        ' The check walks every page of the search results and can return a message saying nothing
        ' was found, so the body is never left with just the intro fragment.
        _pocMailObject.GetBody().Append(getPurchaseOrderListCheckHtml())

        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Short notice with no detail table: two fixed fragments, then the order id and order number
    ''' inserted as given.
    ''' </summary>
    Friend Shared Function CreateOrderCancelledEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54510069))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54509961))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54509901))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54510210) & _purchaseOrder.id & StringTable.GetString(-54510158) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54510185))

        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Same structure as the cancelled email, with its own subject and the first two body
    ''' fragments.
    ''' </summary>
    Friend Shared Function CreateOrderHeldEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54510204))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54510102))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54510538))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54510210) & _purchaseOrder.id & StringTable.GetString(-54510158) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54510185))

        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

    ''' <summary>
    ''' Notice carrying a caller-supplied error message between fixed fragments, sent to the
    ''' notification groups; no detail table is added.
    ''' </summary>
    Friend Shared Function CreateErrorNotificationEmail(
                          _purchaseOrder As PurchaseOrder,
                          _systemSettings As PocSystemSettings,
                          _errorMessage As String,
                          _sagePoCompanyNumber As Integer
                           ) As PurchaseOrderEmail2
        Dim _pocMailObject As New PurchaseOrderEmail2()

        _pocMailObject.SetSubject(StringTable.GetString(-54510426))

        _pocMailObject.GetBody().Append(StringTable.GetString(-54510337) & _purchaseOrder.id & StringTable.GetString(-54510384))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54510785))
        _pocMailObject.GetBody().Append(StringTable.GetString(-54299143) & _errorMessage & StringTable.GetString(-54510185))

        For Each _string In getStringListFromPurchaseOrderUserRightsTruncated(getUsersForNotificationEmails(_systemSettings.notificationEmailList, _sagePoCompanyNumber))
            _pocMailObject.GetRecipients().Add(_string)
        Next

        Return _pocMailObject
    End Function

#Region "Shared functions"

    ''' <summary>
    ''' Renders the order's detail block: the optional order number, supplier, due date, delivery
    ''' address, the items table with its carriage and total rows, the decision digest and any
    ''' budget warnings. No greeting or sign-off is included. Each optional column set in the header
    ''' must match the cells written in the line, carriage and total rows, so a change to one column
    ''' must be made in all four places to keep the table aligned.
    ''' </summary>
    Private Shared Function getPurchaseOrderHtmlIfForInternalUseOrAuthentication(
                                          _purchaseOrder As PurchaseOrder,
                                          _showBudgetExceededWarnings As Boolean,
                                          _sagePoCompanyNumber As String,
                                          _systemSettings As PocSystemSettings
                                        ) As String
        Dim stringbuilder As New StringBuilder
        'does not include greeting or message-end

        If _systemSettings Is Nothing Then
            ' With no settings from the caller, they are read as JSON through
            ' ResolveAccountReference for this company, using the number converted to Integer.
            _systemSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PocSystemSettings)(
                                PurchaseOrderProcessing.ResolveAccountReference(StringTable.GetString(-54510781), CInt(_sagePoCompanyNumber)), JsonSettings.DefaultOptions)
            ' If deserialisation returns Nothing, a default PocSystemSettings is used, so the code
            ' below never has to check the settings for Nothing.
            If _systemSettings Is Nothing Then _systemSettings = New PocSystemSettings
        End If

        ' Setup data supplies the decimal places used for the quantity and unit price cells
        ' further down.
        Dim setupData As SetupDataFunctions.SetupData = SetupDataFunctions.SetupData.getSetupData(ZenneRo.Constants.ConnectionMode.Default, False)

        ' This is the other half of the test in the status factories: the number appears here only
        ' when the setting is on and the number differs from the sentinel.
        If _purchaseOrder.ORDER_NUMBER <> StringTable.GetString(-54385856) And _systemSettings.showSagePoNumberInEmails Then
            stringbuilder.Append(StringTable.GetString(-54510666) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54510709))
        End If

        'Second line, supplier account + name
        Dim supplierAccount As SupplierFunctions.SupplierCode = Globals.Database.GetRecord(Of SupplierFunctions.SupplierCode)(StringTable.GetString(-54300881), _purchaseOrder.ACCOUNT_REF)
        Dim supplierName As String = Nothing
        ' A missing supplier leaves the name Nothing; the supplier line is still written using
        ' only the account reference.
        If supplierAccount IsNot Nothing Then supplierName = supplierAccount.NAME
        stringbuilder.Append(StringTable.GetString(-54510611) & encodeHtml(_purchaseOrder.ACCOUNT_REF) & StringTable.GetString(-54265421) & encodeHtml(supplierName) & StringTable.GetString(-54510634))

        ' Comparing a Date with Nothing checks it against the default Date value, so an order with
        ' no due date set skips this line.
        If _systemSettings.showDueDatesInEmails AndAlso _purchaseOrder.DUE_DATE <> Nothing Then
            stringbuilder.Append(StringTable.GetString(-54511047) & _purchaseOrder.DUE_DATE.ToString(StringTable.GetString(-54383628)) & StringTable.GetString(-54517708))
        End If

        'Delivery Address
        If _purchaseOrder.DELIVERY_NAME <> String.Empty Or _purchaseOrder.DEL_ADDRESS_1 <> String.Empty Then
            stringbuilder.Append(StringTable.GetString(-54511078))
            stringbuilder.Append(StringTable.GetString(-54299143))
            If (_purchaseOrder.DELIVERY_NAME <> String.Empty) Then stringbuilder.Append(StringTable.GetString(-54510982) & encodeHtml(_purchaseOrder.DELIVERY_NAME) & StringTable.GetString(-54510988))
            If (_purchaseOrder.DEL_ADDRESS_1 <> String.Empty) Then stringbuilder.Append(encodeHtml(_purchaseOrder.DEL_ADDRESS_1) & StringTable.GetString(-54340310))
            If (_purchaseOrder.DEL_ADDRESS_2 <> String.Empty) Then stringbuilder.Append(encodeHtml(_purchaseOrder.DEL_ADDRESS_2) & StringTable.GetString(-54340310))
            If (_purchaseOrder.DEL_ADDRESS_3 <> String.Empty) Then stringbuilder.Append(encodeHtml(_purchaseOrder.DEL_ADDRESS_3) & StringTable.GetString(-54340310))
            If (_purchaseOrder.DEL_ADDRESS_4 <> String.Empty) Then stringbuilder.Append(encodeHtml(_purchaseOrder.DEL_ADDRESS_4) & StringTable.GetString(-54340310))
            If (_purchaseOrder.DEL_ADDRESS_5 <> String.Empty) Then stringbuilder.Append(encodeHtml(_purchaseOrder.DEL_ADDRESS_5) & StringTable.GetString(-54340310))
            stringbuilder.Append(StringTable.GetString(-54517708))
        End If

        ' This fragment appears only when VAT and gross are not hidden; the fragment after it is
        ' written in both cases.
        If Not _systemSettings.hideVatAndGross Then
            stringbuilder.Append(StringTable.GetString(-54511004))
        End If
        stringbuilder.Append(StringTable.GetString(-54510933))


        ' ***** ITEMS SECTION ***** '
        ' Table Header Row
        stringbuilder.Append(StringTable.GetString(-54510872))
        ' Header cells for optional columns follow a fixed order: product code, unit, then a fixed
        ' cell, then nominal, department, project and cost code. Every row below repeats this
        ' order.
        If _systemSettings.showProductCodesInEmails Then stringbuilder.Append(StringTable.GetString(-54510874))
        If _systemSettings.showUnitsInEmails Then stringbuilder.Append(StringTable.GetString(-54511324))
        stringbuilder.Append(StringTable.GetString(-54511264))
        If _systemSettings.showNominalsInEmails Then stringbuilder.Append(StringTable.GetString(-54511198))
        If _systemSettings.showDepartmentsInEmails Then stringbuilder.Append(StringTable.GetString(-54511136))
        If _systemSettings.showProjectsInEmails Then stringbuilder.Append(StringTable.GetString(-54511572))
        If _systemSettings.showCostCodesInEmails Then stringbuilder.Append(StringTable.GetString(-54511510))
        stringbuilder.Append(StringTable.GetString(-54511446))
        ' The column heading shows the order's currency code and the HTML for its symbol; the
        ' currency is looked up by CURRENCYID for each part.
        stringbuilder.Append(StringTable.GetString(-54511382) & CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).CODE & StringTable.GetString(-54301985) & CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).SYMBOL) & StringTable.GetString(-54511832))


        Dim nominalDescription As String
        Dim departmentDescription As String
        Dim netAmountLabel As String = StringTable.GetString(-54511833)
        ' A non-empty netAmountLabel in the settings replaces the default heading text for the net
        ' column.
        If _systemSettings.netAmountLabel <> String.Empty Then netAmountLabel = _systemSettings.netAmountLabel
        stringbuilder.Append(StringTable.GetString(-54511850) & netAmountLabel & StringTable.GetString(-54265421) & CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).CODE & StringTable.GetString(-54301985) & CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).SYMBOL) & StringTable.GetString(-54511832))

        ' The VAT column needs includeVatColumnInNotificationEmails on and hideVatAndGross off.
        ' The same pair of tests controls the VAT cells in the line, carriage and total rows.
        If _systemSettings.includeVatColumnInNotificationEmails And Not _systemSettings.hideVatAndGross Then
            stringbuilder.Append(StringTable.GetString(-54511781) & CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).CODE & StringTable.GetString(-54301985) & CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).SYMBOL) & StringTable.GetString(-54511709))
        End If

        If _systemSettings.showDueDatesInEmails Then stringbuilder.Append(StringTable.GetString(-54511714))

        stringbuilder.Append(StringTable.GetString(-54511654))

        stringbuilder.Append(StringTable.GetString(-54392535))

        ' One table row per line item, with cells in the same order as the header.
        For Each _lineItem As LineItemFunctions.LineItem In _purchaseOrder.lineItems
            'Table Body Elements
            stringbuilder.Append(StringTable.GetString(-54438549))
            If _systemSettings.showProductCodesInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511669))
                stringbuilder.Append(encodeHtml(_lineItem.STOCK_CODE))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showUnitsInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511669))
                stringbuilder.Append(encodeHtml(_lineItem.UNIT_OF_SALE))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            stringbuilder.Append(StringTable.GetString(-54511669))
            stringbuilder.Append(encodeHtml(_lineItem.DESCRIPTION))
            ' Prepay items get a marker after the description, inside the same cell.
            If _lineItem.isPrepayItem Then stringbuilder.Append(StringTable.GetString(-54512085))
            ' For service products, the service text is HTML-encoded, then one table fragment is
            ' replaced with another, and the result is added inside the description cell.
            If _lineItem.lineProduct.isServiceProduct Then stringbuilder.Append(StringTable.GetString(-54512047) & encodeHtml(_lineItem.serviceItemText).Replace(StringTable.GetString(-54300467), StringTable.GetString(-54340310)) & StringTable.GetString(-54318096))
            stringbuilder.Append(StringTable.GetString(-54438507))
            If _systemSettings.showNominalsInEmails Then
                ' Any exception from the nominal lookup or from reading its NAME gives an empty
                ' description, so the cell still shows the code followed by the separator.
                Try
                    nominalDescription = Globals.Database.GetRecord(Of NominalFunctions.NominalCode)(StringTable.GetString(-54300910), _lineItem.NOMINAL_CODE).NAME
                Catch ex As Exception
                    nominalDescription = String.Empty
                End Try
                stringbuilder.Append(StringTable.GetString(-54511669))
                stringbuilder.Append(encodeHtml(_lineItem.NOMINAL_CODE & StringTable.GetString(-54301985) & nominalDescription))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showDepartmentsInEmails Then
                ' Handled like the nominal cell: a failed lookup leaves only the department number
                ' and the separator.
                Try
                    departmentDescription = Globals.Database.GetRecord(Of DepartmentFunctions.DepartmentCode)(StringTable.GetString(-54300823), _lineItem.DEPT_NUMBER).NAME
                Catch ex As Exception
                    departmentDescription = String.Empty
                End Try
                stringbuilder.Append(StringTable.GetString(-54511669))
                stringbuilder.Append(encodeHtml(_lineItem.DEPT_NUMBER & StringTable.GetString(-54301985) & departmentDescription))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showProjectsInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511669))
                ' A project id of 0 means no project, so the cell is written empty.
                If Not _lineItem.PROJECT_ID = 0 Then
                    Try
                        Dim projectResult As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), _lineItem.PROJECT_ID)

                        ' A known project shows its reference, plus a separator and its name when
                        ' the name is not empty.
                        If Not projectResult Is Nothing Then
                            stringbuilder.Append(encodeHtml(CStr(projectResult.Reference)))
                            If Not projectResult.Name = String.Empty Then
                                stringbuilder.Append(StringTable.GetString(-54340310))
                                stringbuilder.Append(encodeHtml(projectResult.Name))
                            End If
                        Else
                            ' An unknown project id is logged as a warning and shown as a question
                            ' mark, so the row keeps its cell.
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54512052) & _lineItem.PROJECT_ID & StringTable.GetString(-54511947), 0, 0, 0)
                            stringbuilder.Append("?"c)
                        End If
                    Catch ex As ReportGenerationException
                        stringbuilder.Append("?"c)
                    End Try

                End If
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showCostCodesInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511669))
                Try
                    ' Cost codes come from getCostCodeFromList; as with projects, only
                    ' ReportGenerationException is caught and shown as a question mark.
                    stringbuilder.Append(CostCodeFunctions.CostCode.getCostCodeFromList(_lineItem.COST_CODE_ID, True).Reference)
                Catch ex As ReportGenerationException
                    stringbuilder.Append("?"c)
                End Try
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            stringbuilder.Append(StringTable.GetString(-54511982))
            ' The format string is a table fragment followed by the decimal-place count from setup
            ' data, so the precision follows the configured STOCK_QTYDP.
            stringbuilder.Append(Format(_lineItem.QTY_ORDER, StringTable.GetString(-54337013) & CInt(setupData.STOCK_QTYDP)))
            stringbuilder.Append(StringTable.GetString(-54438507))
            stringbuilder.Append(StringTable.GetString(-54511982))
            ' Unit price after discount, with DISCOUNT_AMOUNT read as a percentage. For example,
            ' 20.00 with a discount of 15 gives 20 × 0.85 = 17.00, formatted with STOCK_UNITDP
            ' decimal places.
            stringbuilder.Append(Format((_lineItem.UNIT_PRICE * (1 - _lineItem.DISCOUNT_AMOUNT / 100)), StringTable.GetString(-54337013) & CInt(setupData.STOCK_UNITDP)))
            stringbuilder.Append(StringTable.GetString(-54438507))
            stringbuilder.Append(StringTable.GetString(-54511982))
            ' Net and tax amounts use one fixed format fragment, not the setup-data precision used
            ' for quantity and price.
            stringbuilder.Append(Format((_lineItem.NET_AMOUNT), StringTable.GetString(-54349890)))
            stringbuilder.Append(StringTable.GetString(-54438507))
            If _systemSettings.includeVatColumnInNotificationEmails And Not _systemSettings.hideVatAndGross Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(Format((_lineItem.TAX_AMOUNT), StringTable.GetString(-54349890)))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showDueDatesInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511897))
                ' A line with no due date keeps its empty cell, so the columns stay aligned.
                If Not _lineItem.DUE_DATE = Nothing Then
                    stringbuilder.Append(_lineItem.DUE_DATE.ToString(StringTable.GetString(-54383628)))
                End If
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            stringbuilder.Append(StringTable.GetString(-54438826))
        Next

        stringbuilder.Append(StringTable.GetString(-54512341))

        ' The carriage row writes a label cell, then filler cells for each optional column that is
        ' on, then the carriage net, tax and due-date cells, matching the header.
        If Not _systemSettings.hideCarriageSection Then
            stringbuilder.Append(StringTable.GetString(-54438549))
            stringbuilder.Append(StringTable.GetString(-54511669))
            stringbuilder.Append(StringTable.GetString(-54512257))
            stringbuilder.Append(StringTable.GetString(-54438507))

            If _systemSettings.showProductCodesInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showUnitsInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If

            ' Two fixed filler cells take the places of the fixed columns in the header.
            stringbuilder.Append(StringTable.GetString(-54511669))
            stringbuilder.Append(StringTable.GetString(-54438507))
            stringbuilder.Append(StringTable.GetString(-54511669))
            stringbuilder.Append(StringTable.GetString(-54438507))

            If _systemSettings.showNominalsInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showDepartmentsInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showProjectsInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showCostCodesInEmails Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If

            stringbuilder.Append(StringTable.GetString(-54511982))
            ' Carriage net comes from the order itself, not from the line items.
            stringbuilder.Append(Format(_purchaseOrder.CARR_NET, StringTable.GetString(-54349890)))
            stringbuilder.Append(StringTable.GetString(-54438507))
            If _systemSettings.includeVatColumnInNotificationEmails And Not _systemSettings.hideVatAndGross Then
                stringbuilder.Append(StringTable.GetString(-54511982))
                stringbuilder.Append(Format(_purchaseOrder.CARR_TAX, StringTable.GetString(-54349890)))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            If _systemSettings.showDueDatesInEmails Then
                stringbuilder.Append(StringTable.GetString(-54512276))
                stringbuilder.Append(StringTable.GetString(-54438507))
            End If
            stringbuilder.Append(StringTable.GetString(-54438826))
            stringbuilder.Append(StringTable.GetString(-54512341))
        End If
        ' ***** END OF CARRIAGE ROW ***** '

        ' Total Row
        stringbuilder.Append(StringTable.GetString(-54438549))
        ' A non-empty netTotalLabel replaces the default label of the total row.
        Dim netText As String = StringTable.GetString(-54512295)
        If _systemSettings.netTotalLabel <> String.Empty Then netText = _systemSettings.netTotalLabel
        stringbuilder.Append(StringTable.GetString(-54511669))
        stringbuilder.Append(StringTable.GetString(-54510982) & netText & StringTable.GetString(-54512299))
        stringbuilder.Append(StringTable.GetString(-54438507))
        ' Filler cells for the optional columns keep the total values under the right headings.
        If _systemSettings.showProductCodesInEmails Then
            stringbuilder.Append(StringTable.GetString(-54511982))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        If _systemSettings.showUnitsInEmails Then
            stringbuilder.Append(StringTable.GetString(-54511982))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If

        stringbuilder.Append(StringTable.GetString(-54512276))
        stringbuilder.Append(StringTable.GetString(-54438507))

        If _systemSettings.showNominalsInEmails Then
            stringbuilder.Append(StringTable.GetString(-54511897))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        If _systemSettings.showDepartmentsInEmails Then
            stringbuilder.Append(StringTable.GetString(-54511897))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        If _systemSettings.showProjectsInEmails Then
            stringbuilder.Append(StringTable.GetString(-54511897))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        If _systemSettings.showCostCodesInEmails Then
            stringbuilder.Append(StringTable.GetString(-54511982))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        stringbuilder.Append(StringTable.GetString(-54511982))
        ' The totals label cell repeats the currency code and symbol; a VAT-inclusive label is
        ' added only when the VAT column is shown.
        stringbuilder.Append(StringTable.GetString(-54510982) & CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).CODE & StringTable.GetString(-54301985) & CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).SYMBOL) & StringTable.GetString(-54512299))
        If _systemSettings.includeVatColumnInNotificationEmails And Not _systemSettings.hideVatAndGross Then
            stringbuilder.Append(StringTable.GetString(-54512306) & CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).CODE & StringTable.GetString(-54301985) & CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(_purchaseOrder.CURRENCYID).SYMBOL) & StringTable.GetString(-54512243))
        End If
        stringbuilder.Append(StringTable.GetString(-54438507))
        stringbuilder.Append(StringTable.GetString(-54511982))
        ' The net total is items net plus carriage net, taken from order-level fields and not
        ' summed from the cells above. For example, 100.00 + 7.50 gives 107.50.
        stringbuilder.Append(StringTable.GetString(-54510982) & Format(_purchaseOrder.ITEMS_NET + _purchaseOrder.CARR_NET, StringTable.GetString(-54349890)) & StringTable.GetString(-54512299))
        If _systemSettings.includeVatColumnInNotificationEmails And Not _systemSettings.hideVatAndGross Then
            ' The gross total adds item and carriage tax to the net total. For example, 107.50 +
            ' 20.00 + 1.50 gives 129.00.
            stringbuilder.Append(StringTable.GetString(-54512129) & Format((_purchaseOrder.ITEMS_NET + _purchaseOrder.CARR_NET + _purchaseOrder.ITEMS_TAX + _purchaseOrder.CARR_TAX), StringTable.GetString(-54349890)) & StringTable.GetString(-54512299))
        End If
        stringbuilder.Append(StringTable.GetString(-54438507))
        If _systemSettings.includeVatColumnInNotificationEmails And Not _systemSettings.hideVatAndGross Then
            stringbuilder.Append(StringTable.GetString(-54511982))
            ' The tax cell is item tax plus carriage tax, shown only when the VAT column is shown.
            stringbuilder.Append(StringTable.GetString(-54510982) & Format((_purchaseOrder.ITEMS_TAX + _purchaseOrder.CARR_TAX), StringTable.GetString(-54349890)) & StringTable.GetString(-54512299))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        If _systemSettings.showDueDatesInEmails Then
            stringbuilder.Append(StringTable.GetString(-54512276))
            stringbuilder.Append(StringTable.GetString(-54438507))
        End If
        stringbuilder.Append(StringTable.GetString(-54438826))

        stringbuilder.Append(StringTable.GetString(-54392537))

        stringbuilder.Append(StringTable.GetString(-54392556))

        'Decision Digest Block
        If Licence.getLicence.isOperationLicensed(Operation.getOperationById(OperationId.POC_Decision_Digest)) Then
            ' This digest block uses different fragments from the one in CreatePurchaseOrderEmail
            ' and inserts the order id twice.
            Dim decisionDigestString As String = StringTable.GetString(-54512163) & Globals.CurrentCompany.GetId() & StringTable.GetString(-54516953) & _purchaseOrder.id & StringTable.GetString(-54512534) & _purchaseOrder.id & StringTable.GetString(-54512555)
            stringbuilder.Append(decisionDigestString)
        End If

        'Budget warnings block
        If _showBudgetExceededWarnings Then
            ' Starts as an empty list so that a ValidationException can still add its message as a
            ' single entry; any other exception leaves this method.
            Dim budgetErrorList As New List(Of String)
            Try
                ' When the check succeeds, its returned list replaces the empty one, and its
                ' entries are written as given, without HTML encoding.
                budgetErrorList = PurchaseOrderProcessing.CheckBudgetLimits(_purchaseOrder, CInt(_sagePoCompanyNumber), True)
            Catch ex As ValidationException
                budgetErrorList.Add(ex.Message)
            End Try

            ' The warnings block, with its heading, list items and closing fragment, is written
            ' only when there is at least one entry.
            If budgetErrorList.Count > 0 Then
                stringbuilder.Append(StringTable.GetString(-54512574))
                stringbuilder.Append(StringTable.GetString(-54277749))
                For Each errorMessage As String In budgetErrorList
                    stringbuilder.Append(StringTable.GetString(-54277671) & errorMessage & StringTable.GetString(-54277678))
                Next
                stringbuilder.Append(StringTable.GetString(-54277682))
            End If
        End If

        Return stringbuilder.ToString()
    End Function

    ''' <summary>
    ''' Wraps System.Net.WebUtility.HtmlEncode, so markup characters in order data are shown as text
    ''' rather than parsed as HTML.
    ''' </summary>
    Private Shared Function encodeHtml(value As String) As String
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Finds the users who belong to any of the given notification groups. A Nothing or empty group
    ''' list returns an empty list without running a query.
    ''' </summary>
    Private Shared Function getUsersForNotificationEmails(
                                         _userGroups As List(Of String),
                                        _sagePoCompanyNumber As Integer
                                       ) As List(Of PurchaseOrderUserRights)
        Dim userList As New List(Of PurchaseOrderUserRights)
        If _userGroups Is Nothing OrElse _userGroups.Count = 0 Then Return userList

        Dim userGroupString As New StringBuilder
        ' Each group id is wrapped in the quoting fragment, and occurrences of that fragment
        ' inside the id are replaced first. Ids are joined with commas, so ids A and B become
        ' quoted A, a comma, then quoted B.
        For Each _groupId As String In _userGroups
            If userGroupString.Length > 0 Then userGroupString.Append(","c)
            userGroupString.Append(StringTable.GetString(-54301379) & Replace(_groupId, StringTable.GetString(-54301379), StringTable.GetString(-54512500)) & StringTable.GetString(-54301379))
        Next

        ' The quoted list is placed between a query prefix and a closing fragment, then run
        ' against the reporting store for this company.
        Dim sql As String = StringTable.GetString(-54512505) & userGroupString.ToString & StringTable.GetString(-54298159)
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, Nothing, _sagePoCompanyNumber)

        For Each _row As DataRow In dt.Rows
            ' Each row holds a JSON user-rights record in one column; a row that fails to
            ' deserialise throws out of this method.
            userList.Add(Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderUserRights)(CStr(_row.Item(StringTable.GetString(-54358007))), JsonSettings.DefaultOptions))
        Next

        Return userList
    End Function

    ''' <summary>
    '''  Turn a List of PurchaseOrderUserRights into a distinct List of Strings
    ''' </summary>
    Private Shared Function getStringListFromPurchaseOrderUserRightsTruncated(_purchaseOrderUserRights As List(Of PurchaseOrderUserRights)) As List(Of String)
        ' A set, so a user who is in two notified groups yields one label.
        Dim returnList As HashSet(Of String) = New HashSet(Of String)
        For Each _usr As PurchaseOrderUserRights In _purchaseOrderUserRights
            ' The label uses the same name, fragment, address, fragment pattern as the raiser
            ' labels in the factories, so identical people also collapse in the recipient set.
            Dim _string As String = _usr.name & StringTable.GetString(-54299025) & _usr.emailAddress & StringTable.GetString(-54299034)
            returnList.Add(_string)
        Next

        Return returnList.ToList
    End Function

    ''' <summary>
    ''' Returns one summary per user in the given authorisation group, with its code, a numeric
    ''' value and, when readable, the user's name. It logs the group id before the query and the row
    ''' count after it.
    ''' </summary>
    Private Shared Function getPurchaseOrderTotalsForPurchaseOrderUsers(_userGroupId As Integer,
                                        _sagePoCompanyNumber As Integer) As List(Of ItemSummary)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54512839) & _userGroupId, 251, 2, _sagePoCompanyNumber)

        Dim purchaseOrderUsers As New List(Of ItemSummary)

        Dim sql As String = StringTable.GetString(-54512868)
        Dim _params = New List(Of Object)
        ' The group id is passed as a query parameter, not concatenated into the SQL.
        _params.Add(_userGroupId)

        Dim userList As DataTable = Globals.Reporting.ExecuteQuery(sql, _params, _sagePoCompanyNumber)

        Dim resultLevel As EventLogWriter.LogLevel = EventLogWriter.LogLevel.Verbose
        ' An empty result is logged as critical, twice, under different event ids, because no user
        ' in the group means nobody will be asked to authorise.
        If userList.Rows.Count = 0 Then resultLevel = EventLogWriter.LogLevel.Critical
        EventLogWriter.WriteLog(resultLevel, StringTable.GetString(-54305726) & userList.Rows.Count & StringTable.GetString(-54512690) & _userGroupId, 252, 2, _sagePoCompanyNumber)
        If userList.Rows.Count = 0 Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54513109) & _userGroupId & StringTable.GetString(-54513140), 23978, 0, 0)

        For Each currentRow As DataRow In userList.Rows
            Dim currentUser As New ItemSummary
            currentUser.SetCode(CStr(currentRow(StringTable.GetString(-54512987))))
            ' The value column is converted with CDec, so a non-numeric value in it throws out of
            ' the loop.
            currentUser.SetValue(CDec(currentRow(StringTable.GetString(-54513014))))

            ' If the rights JSON cannot be read, the error is logged and the user is still added,
            ' with no description.
            Try
                Dim purchaseOrderUserRight As PurchaseOrderUserRights = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderUserRights)(CStr(currentRow(StringTable.GetString(-54358007))), JsonSettings.DefaultOptions)
                currentUser.SetDescription(purchaseOrderUserRight.name)
            Catch e As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54512907) & e.ToString, 0, 0, 0)
            End Try

            purchaseOrderUsers.Add(currentUser)
        Next

        Return purchaseOrderUsers
    End Function

    ''' <summary>
    ''' Returns the subject suffix made of a fragment and the supplier name. If the lookup throws,
    ''' it logs the order id and returns Nothing. No return type is declared, so the result is typed
    ''' Object.
    ''' </summary>
    Private Shared Function generateSubjectLineSuffix(_purchaseOrder As PurchaseOrder)
        Dim subjectLineSuffix As String = Nothing
        Try
            subjectLineSuffix = StringTable.GetString(-54512954) & getSupplierName(_purchaseOrder)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54513364) & _purchaseOrder.id, 325, 0, 0)
        End Try
        Return subjectLineSuffix
    End Function

    ''' <summary>
    ''' Returns Nothing when the order is Nothing or no supplier record matches its account
    ''' reference.
    ''' </summary>
    Private Shared Function getSupplierName(_purchaseOrder As PurchaseOrder) As String
        Dim supplierName As String = Nothing
        If _purchaseOrder IsNot Nothing Then
            Dim supplierAccount As SupplierFunctions.SupplierCode = Globals.Database.GetRecord(Of SupplierFunctions.SupplierCode)(StringTable.GetString(-54300881), _purchaseOrder.ACCOUNT_REF)
            If supplierAccount IsNot Nothing Then supplierName = supplierAccount.NAME
        End If
        Return supplierName
    End Function

    Private Shared Function getPurchaseOrderListCheckHtml() As String
        Dim stringbuilder As New StringBuilder()
        ' All stored orders are loaded once and keyed by their order number as an Integer, so each
        ' comparison below is a dictionary lookup; a duplicate order number would make
        ' ToDictionary throw.
        Dim storedOrders As List(Of PurchaseOrder) = Globals.Database.QueryRecords(Of PurchaseOrder)(StringTable.GetString(-54310881), Nothing, Nothing, StringTable.GetString(-54311067), Nothing)
        Dim storedOrdersByNumber As Dictionary(Of Integer, PurchaseOrder) = storedOrders.ToDictionary(Function(_order As PurchaseOrder) CInt(_order.ORDER_NUMBER))

        Dim purchaseOrderList As New PurchaseOrderList()
        ' Pages of 50 are requested at offsets 0, 50, 100 and so on until the search reports no
        ' more data.
        Dim pageSize As Integer = 50
        Dim offset As Integer = 0
        ' Seeding the flag as True makes the loop fetch the first page; each search result then
        ' replaces the list and its flag.
        purchaseOrderList.moreDataAvailable = True

        While purchaseOrderList.moreDataAvailable
            purchaseOrderList = PurchaseOrderProcessing.SearchPurchaseOrders(StringTable.GetString(-54413660), CStr(0), StringTable.GetString(-54413660), pageSize, offset, StringTable.GetString(-54309517), StringTable.GetString(-54311067), String.Empty, String.Empty, 0)
            For Each _purchaseOrder As PurchaseOrder In purchaseOrderList.poList
                ' Only orders whose status is one of the awaiting-authorisation column names are
                ' compared; all others are skipped.
                If AwaitingAuthorisationStatuses.FullColumnNames.Contains(_purchaseOrder.poStatus) Then
                    stringbuilder.Append(comparePurchaseOrderWithStored(_purchaseOrder, storedOrdersByNumber))
                End If
            Next
            offset += pageSize
        End While

        ' When no order produced a difference, a single fixed fragment is returned; otherwise a
        ' heading is inserted before the collected entries.
        If stringbuilder.Length = 0 Then
            stringbuilder.Append(StringTable.GetString(-54513285))
        Else
            stringbuilder.Insert(0, StringTable.GetString(-54513317))
        End If

        Return stringbuilder.ToString()
    End Function

    ''' <summary>
    ''' Compares a searched order with its stored copy by account reference, net total and number of
    ''' line items. It returns an HTML block when anything differs, or an empty string when all
    ''' match.
    ''' </summary>
    Private Shared Function comparePurchaseOrderWithStored(_purchaseOrder As PurchaseOrder, _storedOrders As Dictionary(Of Integer, PurchaseOrder)) As String
        Dim stringbuilder As New StringBuilder()
        ' Both clauses start with a placeholder value of 0 and receive the stored order's number
        ' and first item once that order is found.
        Dim whereClauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54311138), 0, CustomerFunctions.WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54304983), 0, CustomerFunctions.WhereClauseComparisonOperator.GREATER_THAN_OR_EQUAL_TO)
        }

        Try
            ' An order number missing from the stored dictionary raises KeyNotFoundException,
            ' which is reported as its own message instead of a comparison.
            Dim storedOrder As PurchaseOrder = _storedOrders(CInt(_purchaseOrder.ORDER_NUMBER))
            If _purchaseOrder.ACCOUNT_REF <> storedOrder.ACCOUNT_REF Then
                stringbuilder.Append(StringTable.GetString(-54522013) & _purchaseOrder.ACCOUNT_REF & StringTable.GetString(-54521932) & storedOrder.ACCOUNT_REF & StringTable.GetString(-54521945))
            End If
            ' Totals are compared rounded to 2 places, so 10.004 and 10.001 both become 10.00 and
            ' count as equal.
            If Math.Round(_purchaseOrder.BASE_TOT_NET, 2) <> Math.Round(storedOrder.BASE_TOT_NET, 2) Then
                stringbuilder.Append(StringTable.GetString(-54521979) & Format(_purchaseOrder.BASE_TOT_NET, StringTable.GetString(-54349890)) & StringTable.GetString(-54521932) & Format(storedOrder.BASE_TOT_NET, StringTable.GetString(-54349890)) & StringTable.GetString(-54521945))
            End If

            whereClauses(0).SetFilterValue(storedOrder.ORDER_NUMBER)
            whereClauses(1).SetFilterValue(storedOrder.FIRST_ITEM)
            ' The stored line items are loaded only now, filtered by order number and a first-item
            ' bound, and they replace whatever the stored order held before.
            storedOrder.lineItems = Globals.Database.QueryRecords(Of LineItemFunctions.LineItem)(StringTable.GetString(-54311163), whereClauses, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)

            If _purchaseOrder.lineItems.Count <> storedOrder.lineItems.Count Then
                stringbuilder.Append(StringTable.GetString(-54521908) & _purchaseOrder.lineItems.Count & StringTable.GetString(-54521932) & storedOrder.lineItems.Count & StringTable.GetString(-54521945))
            End If
        Catch ex As KeyNotFoundException
            stringbuilder.Append(StringTable.GetString(-54522344) & _purchaseOrder.id & StringTable.GetString(-54522358) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54522293))
        End Try

        ' The order id and number heading and the closing fragment are added only when there is at
        ' least one difference or the missing-order message.
        If stringbuilder.Length > 0 Then
            stringbuilder.Insert(0, StringTable.GetString(-54522298) & _purchaseOrder.id & StringTable.GetString(-54522185) & _purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54522224))
            stringbuilder.Append(StringTable.GetString(-54277682))
        End If

        Return stringbuilder.ToString()
    End Function
#End Region
End Class
