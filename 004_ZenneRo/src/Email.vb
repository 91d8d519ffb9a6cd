Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' This module builds the HTML pieces of notices and reports, and sends mail either through local
''' settings or through the e-mail web API request defined at the bottom.
''' </summary>
Module Email

	Partial Friend NotInheritable Class EmailDispatch

		Private _status As Integer
		Private _senderName As String
		Private _senderAddress As String
		Private _recipients As List(Of String)
		Private _replyName As String
		Private _replyAddress As String
		Private _ccList As List(Of String)
		Private _bccList As List(Of String)
		Private _databaseName As String
		Private _logTable As String
		Private _attachmentPath As String
		Private _attachments As List(Of String) = Nothing
		Private _includeAttachments As Boolean = False
		Private _rows As List(Of List(Of String)) = Nothing
		Private _server As String = Nothing
		Private _sourceName As String = Nothing
		Private _password As String = Nothing
		Private _port As Integer = 0
		Private _useSsl As Boolean = False
		Private _sourceApp As String = Nothing
		Private _sourceConnection As String = Nothing
		Private _sourceSetting As String = Nothing
		Private _tempOffset As Integer
		Private _invoiceOffset As Integer
		Private _worker As Threading.Thread = Nothing

		''' <summary>
		''' Every argument is positional and many neighbouring parameters are String or List(Of
		''' String). Swapping two of them still compiles, so check the order against the call in
		''' DispatchEmail whenever this signature changes.
		''' </summary>
		Friend Sub New(senderName As String, senderAddress As String, recipients As List(Of String), replyName As String, replyAddress As String, ccList As List(Of String), bccList As List(Of String), databaseName As String, logTable As String, attachmentPath As String, server As String, sourceName As String, password As String, port As Integer, useSsl As Boolean, sourceApp As String, sourceConnection As String, sourceSetting As String, tempOffset As Integer, invoiceOffset As Integer, attachments As List(Of String), includeAttachments As Boolean)
			_senderName = senderName
			_senderAddress = senderAddress
			_recipients = recipients
			_replyName = replyName
			_replyAddress = replyAddress
			_ccList = ccList
			_bccList = bccList
			_databaseName = databaseName
			_logTable = logTable
			_attachmentPath = attachmentPath
			_attachments = attachments
			_includeAttachments = includeAttachments

			' PrepareMessage runs after the sender, recipient, reply, copy, log and attachment
			' fields are set, but before the server, credential, port, SSL, source and offset
			' fields. At this point those later fields still hold their declared defaults
			' (Nothing, 0, False), and the two offsets are 0. Anything PrepareMessage reads must
			' come from the first group. Moving this call changes what it sees.
			PrepareMessage()

			_server = server
			_sourceName = sourceName
			_password = password
			_port = port
			_sourceApp = sourceApp
			_sourceConnection = sourceConnection
			_useSsl = useSsl
			_sourceSetting = sourceSetting
			_tempOffset = tempOffset
			_invoiceOffset = invoiceOffset

		End Sub

	End Class

	''' <summary>
	''' This always builds a full page with the banner. The role text sits between two fixed pieces,
	''' and the subject handling follows BuildMessageBody, where Nothing omits the subject markup.
	''' </summary>
	Friend Function BuildHtmlMessage(role As String, subject As String) As String

		Dim mb As StringBuilder = New StringBuilder

		mb.Append(BuildMessageBody(True, True, subject))

		mb.Append(StringTable.GetString(-54438190))
		mb.Append(StringTable.GetString(-54438549))
		mb.Append(StringTable.GetString(-54438556))
		mb.Append(StringTable.GetString(-54438585) & role & StringTable.GetString(-54438503))

		mb.Append(StringTable.GetString(-54438507))
		mb.Append(StringTable.GetString(-54438527))
		mb.Append(StringTable.GetString(-54438443))
		' The pieces from here through the next two lines also open BuildSignature. Keep the two
		' in step if either changes.
		mb.Append(StringTable.GetString(-54438507))
		mb.Append(StringTable.GetString(-54438826))
		mb.Append(StringTable.GetString(-54392556))
		mb.Append(StringTable.GetString(-54299315))

		Return mb.ToString

	End Function

	''' <summary>
	''' fullPage decides whether the document-level pieces are emitted. With fullPage False, both
	''' the leading wrapper pieces and the trailing subject and closing pieces are skipped, so only
	''' the inner block is returned and subject is ignored.
	''' </summary>
	Friend Function BuildMessageBody(fullPage As Boolean, showBanner As Boolean, subject As String) As String

		Dim mb As StringBuilder = New StringBuilder

		If fullPage Then
			mb.Append(StringTable.GetString(-54438846))
			mb.Append(StringTable.GetString(-54438698))
			mb.Append(StringTable.GetString(-54439144))
			mb.Append(StringTable.GetString(-54437535))
		End If

		mb.Append(StringTable.GetString(-54439145))
		mb.Append(StringTable.GetString(-54439101))
		mb.Append(StringTable.GetString(-54439028))
		mb.Append(StringTable.GetString(-54438927))
		mb.Append(StringTable.GetString(-54438941))
		mb.Append(StringTable.GetString(-54438975))
		mb.Append(StringTable.GetString(-54438927))
		mb.Append(StringTable.GetString(-54439399))
		mb.Append(StringTable.GetString(-54439420))
		mb.Append(StringTable.GetString(-54439332))
		mb.Append(StringTable.GetString(-54439352))
		mb.Append(StringTable.GetString(-54439357))
		mb.Append(StringTable.GetString(-54439278))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54439183))
		mb.Append(StringTable.GetString(-54439352))
		mb.Append(StringTable.GetString(-54439189))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54439202))
		mb.Append(StringTable.GetString(-54439638))
		mb.Append(StringTable.GetString(-54439675))


		' The brand header is emitted for every layout, with or without the banner and whether or
		' not the page is full.
		mb.Append(BuildBrandHeader())


		' The banner, service line and divider are always emitted together and in this order, or
		' not at all.
		If showBanner Then

			mb.Append(BuildBanner())

			mb.Append(BuildServiceLine())

			mb.Append(BuildDivider())

		End If


		mb.Append(StringTable.GetString(-54439589))


		If fullPage Then

			mb.Append(StringTable.GetString(-54439604))


			Dim subjectLine As String = String.Empty

			' A subject of Nothing produces no subject markup at all. An empty string still gets
			' its surrounding pieces, just with nothing between them.
			If subject IsNot Nothing Then
				subjectLine = StringTable.GetString(-54439491) & subject & StringTable.GetString(-54265766)
			End If

			' The banner and no-banner layouts differ only in the opening piece around the
			' subject. The closing piece is shared.
			If showBanner Then
				mb.Append(StringTable.GetString(-54439507) & subjectLine & StringTable.GetString(-54439479))
			Else
				mb.Append(StringTable.GetString(-54439488) & subjectLine & StringTable.GetString(-54439479))
			End If


			mb.Append(StringTable.GetString(-54439817))
			mb.Append(StringTable.GetString(-54438549))
			mb.Append(StringTable.GetString(-54439754))

		End If

		Return mb.ToString

	End Function

	''' <summary>
	''' Each group of pieces ends with the same closing piece followed by a line feed. The later
	''' groups (after the last vbLf) are appended without a line feed between them.
	''' </summary>
	Private Function BuildBrandHeader() As String

		Dim mb As StringBuilder = New StringBuilder(StringTable.GetString(-54439686))

		mb.Append(StringTable.GetString(-54439701))
		mb.Append(StringTable.GetString(-54439723))
		mb.Append(StringTable.GetString(-54448339))
		mb.Append(StringTable.GetString(-54448383))
		mb.Append(StringTable.GetString(-54439290))
		' The line feed only separates groups in the generated text. It adds nothing visible in
		' rendered HTML beyond whitespace.
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448275))
		mb.Append(StringTable.GetString(-54448291))
		mb.Append(StringTable.GetString(-54448317))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448223))
		mb.Append(StringTable.GetString(-54448237))
		mb.Append(StringTable.GetString(-54448252))
		mb.Append(StringTable.GetString(-54448147))
		mb.Append(StringTable.GetString(-54448183))
		mb.Append(StringTable.GetString(-54448590))
		mb.Append(StringTable.GetString(-54448624))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448536))
		mb.Append(StringTable.GetString(-54448547))
		mb.Append(StringTable.GetString(-54448183))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448455))
		mb.Append(StringTable.GetString(-54448480))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448509))
		mb.Append(StringTable.GetString(-54448430))
		mb.Append(StringTable.GetString(-54448859))
		mb.Append(StringTable.GetString(-54448777))
		mb.Append(StringTable.GetString(-54448711))
		mb.Append(StringTable.GetString(-54448758))
		mb.Append(StringTable.GetString(-54448674))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448698))
		mb.Append(StringTable.GetString(-54449116))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54449028))
		mb.Append(StringTable.GetString(-54449051))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448967))
		mb.Append(StringTable.GetString(-54448987))
		mb.Append(StringTable.GetString(-54449024))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54448915))
		mb.Append(StringTable.GetString(-54448940))
		mb.Append(StringTable.GetString(-54449368))
		mb.Append(StringTable.GetString(-54449396))
		mb.Append(StringTable.GetString(-54449309))
		mb.Append(StringTable.GetString(-54449334))
		mb.Append(StringTable.GetString(-54449247))
		mb.Append(StringTable.GetString(-54449276))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54449189))
		mb.Append(StringTable.GetString(-54449212))
		mb.Append(StringTable.GetString(-54449632))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54449541))
		mb.Append(StringTable.GetString(-54449595))
		mb.Append(StringTable.GetString(-54449521))
		mb.Append(StringTable.GetString(-54449463))
		mb.Append(StringTable.GetString(-54449902))
		mb.Append(StringTable.GetString(-54449825))
		mb.Append(StringTable.GetString(-54449768))
		mb.Append(StringTable.GetString(-54449692))
		mb.Append(StringTable.GetString(-54450144))
		mb.Append(StringTable.GetString(-54448674))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54450065))
		mb.Append(StringTable.GetString(-54450023))
		mb.Append(StringTable.GetString(-54449965))
		mb.Append(StringTable.GetString(-54450420))
		mb.Append(StringTable.GetString(-54450342))
		mb.Append(StringTable.GetString(-54450264))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54450302))
		mb.Append(StringTable.GetString(-54450627))
		mb.Append(StringTable.GetString(-54450572))
		mb.Append(StringTable.GetString(-54450514))
		mb.Append(StringTable.GetString(-54450433))
		mb.Append(StringTable.GetString(-54450484))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54450919))
		mb.Append(StringTable.GetString(-54450863))
		mb.Append(StringTable.GetString(-54450807))
		mb.Append(StringTable.GetString(-54450751))
		mb.Append(StringTable.GetString(-54451079))
		mb.Append(StringTable.GetString(-54451024))
		mb.Append(StringTable.GetString(-54451069))
		mb.Append(StringTable.GetString(-54450990))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54451423))
		mb.Append(StringTable.GetString(-54451354))
		mb.Append(StringTable.GetString(-54451297))
		mb.Append(StringTable.GetString(-54451244))
		mb.Append(StringTable.GetString(-54451699))
		mb.Append(StringTable.GetString(-54451643))
		mb.Append(StringTable.GetString(-54451561))
		mb.Append(StringTable.GetString(-54451495))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54451913))
		mb.Append(StringTable.GetString(-54451868))
		mb.Append(StringTable.GetString(-54451787))
		mb.Append(StringTable.GetString(-54451838))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54451745))
		mb.Append(StringTable.GetString(-54452211))
		mb.Append(StringTable.GetString(-54452131))
		mb.Append(StringTable.GetString(-54452051))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54451975))
		mb.Append(StringTable.GetString(-54444225))
		mb.Append(StringTable.GetString(-54444171))
		mb.Append(StringTable.GetString(-54444118))
		mb.Append(StringTable.GetString(-54450420))
		mb.Append(StringTable.GetString(-54450342))
		mb.Append(StringTable.GetString(-54450264))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(vbLf)
		mb.Append(StringTable.GetString(-54444062))
		mb.Append(StringTable.GetString(-54444519))
		mb.Append(StringTable.GetString(-54444452))
		mb.Append(StringTable.GetString(-54444398))
		mb.Append(StringTable.GetString(-54450514))
		mb.Append(StringTable.GetString(-54450433))
		mb.Append(StringTable.GetString(-54450484))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54444341))
		mb.Append(StringTable.GetString(-54444738))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54444770))
		mb.Append(StringTable.GetString(-54444798))
		mb.Append(StringTable.GetString(-54444703))
		mb.Append(StringTable.GetString(-54444723))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54444610))
		mb.Append(StringTable.GetString(-54444648))
		mb.Append(StringTable.GetString(-54444670))
		mb.Append(StringTable.GetString(-54444563))
		mb.Append(StringTable.GetString(-54444588))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54444648))
		mb.Append(StringTable.GetString(-54444998))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54445024))
		mb.Append(StringTable.GetString(-54445046))
		mb.Append(StringTable.GetString(-54444952))
		mb.Append(StringTable.GetString(-54444723))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54444969))
		mb.Append(StringTable.GetString(-54444873))
		mb.Append(StringTable.GetString(-54444670))
		mb.Append(StringTable.GetString(-54444563))
		mb.Append(StringTable.GetString(-54444588))
		mb.Append(StringTable.GetString(-54439290))
		mb.Append(StringTable.GetString(-54444873))
		mb.Append(StringTable.GetString(-54444998))
		mb.Append(StringTable.GetString(-54439290))

		Return mb.ToString


	End Function

	''' <summary>
	''' With no As clause the return type is Object. The caller appends the result through
	''' Append(Object), which uses the String's text.
	''' </summary>
	Private Function BuildBanner()

		Dim mb As StringBuilder = New StringBuilder(StringTable.GetString(-54444905))
		mb.Append(StringTable.GetString(-54444808))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54444819))
		mb.Append(StringTable.GetString(-54444839))
		mb.Append(StringTable.GetString(-54444858))
		mb.Append(StringTable.GetString(-54445279))
		mb.Append(StringTable.GetString(-54445306))
		mb.Append(StringTable.GetString(-54445221))
		mb.Append(StringTable.GetString(-54444808))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445235))
		mb.Append(StringTable.GetString(-54445079))
		mb.Append(StringTable.GetString(-54445090))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445118))
		mb.Append(StringTable.GetString(-54445528))
		mb.Append(StringTable.GetString(-54445552))
		mb.Append(StringTable.GetString(-54445443))
		mb.Append(StringTable.GetString(-54445466))
		mb.Append(StringTable.GetString(-54445503))
		mb.Append(StringTable.GetString(-54445398))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445417))
		mb.Append(StringTable.GetString(-54445221))
		mb.Append(StringTable.GetString(-54444808))
		mb.Append(StringTable.GetString(-54444839))
		mb.Append(StringTable.GetString(-54445314))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445356))
		mb.Append(StringTable.GetString(-54445376))
		mb.Append(StringTable.GetString(-54445770))
		mb.Append(StringTable.GetString(-54445804))
		mb.Append(StringTable.GetString(-54445713))
		mb.Append(StringTable.GetString(-54445742))
		mb.Append(StringTable.GetString(-54445635))
		mb.Append(StringTable.GetString(-54445664))
		mb.Append(StringTable.GetString(-54445673))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445569))
		mb.Append(StringTable.GetString(-54445588))
		mb.Append(StringTable.GetString(-54445613))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446019))
		mb.Append(StringTable.GetString(-54446037))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446063))
		mb.Append(StringTable.GetString(-54446069))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445961))
		mb.Append(StringTable.GetString(-54445979))
		mb.Append(StringTable.GetString(-54446002))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54445917))
		mb.Append(StringTable.GetString(-54445924))
		mb.Append(StringTable.GetString(-54445828))
		mb.Append(StringTable.GetString(-54445859))
		mb.Append(StringTable.GetString(-54446279))
		mb.Append(StringTable.GetString(-54446290))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446212))
		mb.Append(StringTable.GetString(-54446238))
		mb.Append(StringTable.GetString(-54446250))
		mb.Append(StringTable.GetString(-54446155))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446177))
		mb.Append(StringTable.GetString(-54446200))
		mb.Append(StringTable.GetString(-54446096))
		mb.Append(StringTable.GetString(-54446123))
		mb.Append(StringTable.GetString(-54446037))
		mb.Append("}"c)

		Return mb.ToString

	End Function

	''' <summary>
	''' This returns the StringBuilder itself, typed as Object. BuildMessageBody passes it to
	''' Append(Object), which calls ToString, so the appended text is the same as if a String were
	''' returned.
	''' </summary>
	Private Function BuildServiceLine()

		Dim mb As New StringBuilder(StringTable.GetString(-54446536))
		mb.Append(StringTable.GetString(-54446548))
		mb.Append(StringTable.GetString(-54446569))
		mb.Append(StringTable.GetString(-54446479))
		mb.Append(StringTable.GetString(-54446502))
		mb.Append(StringTable.GetString(-54445588))
		mb.Append(StringTable.GetString(-54446521))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446431))
		mb.Append(StringTable.GetString(-54446442))
		mb.Append(StringTable.GetString(-54446350))
		mb.Append(StringTable.GetString(-54446383))
		mb.Append(StringTable.GetString(-54446785))
		mb.Append(StringTable.GetString(-54446819))
		mb.Append(StringTable.GetString(-54446726))
		mb.Append(StringTable.GetString(-54446754))
		mb.Append(StringTable.GetString(-54445673))
		mb.Append(StringTable.GetString(-54446665))
		mb.Append(StringTable.GetString(-54446697))
		mb.Append(StringTable.GetString(-54446605))
		mb.Append(StringTable.GetString(-54446626))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54447077))
		mb.Append(StringTable.GetString(-54447101))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447014))
		mb.Append(StringTable.GetString(-54446919))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446943))
		mb.Append(StringTable.GetString(-54447077))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446961))
		mb.Append(StringTable.GetString(-54446868))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54446785))
		mb.Append(StringTable.GetString(-54446889))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447298))
		mb.Append(StringTable.GetString(-54447335))
		mb.Append(StringTable.GetString(-54447353))
		mb.Append(StringTable.GetString(-54447260))
		mb.Append(StringTable.GetString(-54447292))
		mb.Append(StringTable.GetString(-54447196))
		mb.Append(StringTable.GetString(-54447231))
		mb.Append(StringTable.GetString(-54447122))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54447565))
		mb.Append(StringTable.GetString(-54445673))
		mb.Append(StringTable.GetString(-54447590))
		mb.Append(StringTable.GetString(-54445588))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447616))
		mb.Append(StringTable.GetString(-54447519))
		mb.Append(StringTable.GetString(-54447544))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447433))
		mb.Append(StringTable.GetString(-54447565))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447465))
		mb.Append(StringTable.GetString(-54447370))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447292))
		mb.Append(StringTable.GetString(-54447407))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447816))
		mb.Append(StringTable.GetString(-54447833))
		mb.Append(StringTable.GetString(-54447868))
		mb.Append(StringTable.GetString(-54447771))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447683))
		mb.Append(StringTable.GetString(-54447718))
		mb.Append(StringTable.GetString(-54447619))
		mb.Append(StringTable.GetString(-54447652))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447816))
		mb.Append(StringTable.GetString(-54448079))
		mb.Append(StringTable.GetString(-54448109))
		mb.Append(StringTable.GetString(-54448012))
		mb.Append(StringTable.GetString(-54448056))
		mb.Append(StringTable.GetString(-54447771))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54447683))
		mb.Append(StringTable.GetString(-54447956))
		mb.Append(StringTable.GetString(-54447988))
		mb.Append(StringTable.GetString(-54447889))
		mb.Append(StringTable.GetString(-54447933))
		mb.Append(StringTable.GetString(-54456538))
		mb.Append(StringTable.GetString(-54456452))
		mb.Append(StringTable.GetString(-54456493))
		mb.Append(StringTable.GetString(-54456407))
		mb.Append(StringTable.GetString(-54456434))
		mb.Append(StringTable.GetString(-54456348))
		mb.Append(StringTable.GetString(-54456771))
		mb.Append(StringTable.GetString(-54456811))
		mb.Append(StringTable.GetString(-54456728))
		mb.Append(StringTable.GetString(-54456754))
		mb.Append(StringTable.GetString(-54447652))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54456666))
		mb.Append(StringTable.GetString(-54456701))
		mb.Append(StringTable.GetString(-54456594))
		mb.Append(StringTable.GetString(-54456625))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457033))
		mb.Append(StringTable.GetString(-54456625))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457070))
		mb.Append(StringTable.GetString(-54456971))
		mb.Append(StringTable.GetString(-54456625))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457011))
		mb.Append(StringTable.GetString(-54456913))
		mb.Append(StringTable.GetString(-54456957))
		mb.Append(StringTable.GetString(-54456857))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457288))
		mb.Append(StringTable.GetString(-54457309))
		mb.Append(StringTable.GetString(-54457330))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457233))
		mb.Append(StringTable.GetString(-54457268))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457180))
		mb.Append(StringTable.GetString(-54457203))
		mb.Append(StringTable.GetString(-54457112))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457143))
		mb.Append(StringTable.GetString(-54457548))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457588))
		mb.Append(StringTable.GetString(-54457484))
		mb.Append(StringTable.GetString(-54457528))
		mb.Append(StringTable.GetString(-54457429))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457449))
		mb.Append(StringTable.GetString(-54457348))
		mb.Append(StringTable.GetString(-54457390))
		mb.Append(StringTable.GetString(-54457801))
		mb.Append("}"c)

		Return mb

	End Function

	Private Function BuildDivider()

		Dim mb As New StringBuilder(StringTable.GetString(-54457835))
		mb.Append(StringTable.GetString(-54457729))
		mb.Append(StringTable.GetString(-54457756))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54457672))
		mb.Append(StringTable.GetString(-54457691))
		mb.Append(StringTable.GetString(-54457609))
		mb.Append(StringTable.GetString(-54457655))
		mb.Append(StringTable.GetString(-54458065))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54457986))
		mb.Append(StringTable.GetString(-54458027))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54457930))
		mb.Append(StringTable.GetString(-54457983))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54457888))
		mb.Append(StringTable.GetString(-54457915))
		mb.Append(StringTable.GetString(-54458329))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54458246))
		mb.Append(StringTable.GetString(-54458329))
		mb.Append(StringTable.GetString(-54458285))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54458200))
		mb.Append(StringTable.GetString(-54458226))
		mb.Append(StringTable.GetString(-54458140))
		mb.Append(StringTable.GetString(-54458562))
		mb.Append(StringTable.GetString(-54457915))
		mb.Append(StringTable.GetString(-54458608))
		mb.Append(StringTable.GetString(-54458517))
		mb.Append(StringTable.GetString(-54458329))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54458557))
		mb.Append(StringTable.GetString(-54458474))
		mb.Append(StringTable.GetString(-54458403))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54458832))
		mb.Append(StringTable.GetString(-54458866))
		mb.Append(StringTable.GetString(-54457915))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54458788))
		mb.Append(StringTable.GetString(-54458709))
		mb.Append(StringTable.GetString(-54458649))
		mb.Append(StringTable.GetString(-54459086))
		mb.Append(StringTable.GetString(-54459039))
		mb.Append(StringTable.GetString(-54458946))
		mb.Append(StringTable.GetString(-54458890))
		mb.Append(StringTable.GetString(-54458940))
		mb.Append(StringTable.GetString(-54459278))
		mb.Append(StringTable.GetString(-54459328))
		mb.Append(StringTable.GetString(-54459138))
		mb.Append(StringTable.GetString(-54459187))
		mb.Append(StringTable.GetString(-54459645))
		mb.Append(StringTable.GetString(-54459568))
		mb.Append(StringTable.GetString(-54459519))
		mb.Append(StringTable.GetString(-54459426))
		mb.Append(StringTable.GetString(-54459889))
		mb.Append(StringTable.GetString(-54459811))
		mb.Append(StringTable.GetString(-54459758))
		mb.Append(StringTable.GetString(-54459679))
		mb.Append(StringTable.GetString(-54460132))
		mb.Append(StringTable.GetString(-54460052))
		mb.Append(StringTable.GetString(-54460004))
		mb.Append(StringTable.GetString(-54459924))
		mb.Append(StringTable.GetString(-54460378))
		mb.Append(StringTable.GetString(-54460300))
		mb.Append(StringTable.GetString(-54460350))
		mb.Append(StringTable.GetString(-54460270))
		mb.Append(StringTable.GetString(-54460189))
		mb.Append(StringTable.GetString(-54452432))
		mb.Append(StringTable.GetString(-54452466))
		mb.Append(StringTable.GetString(-54452386))
		mb.Append(StringTable.GetString(-54452306))
		mb.Append(StringTable.GetString(-54452225))
		mb.Append(StringTable.GetString(-54452275))
		mb.Append(StringTable.GetString(-54452705))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54452619))
		mb.Append(StringTable.GetString(-54452547))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54452580))
		mb.Append(StringTable.GetString(-54452501))
		mb.Append(StringTable.GetString(-54452935))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54452976))
		mb.Append(StringTable.GetString(-54452884))
		mb.Append(StringTable.GetString(-54452805))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54452843))
		mb.Append(StringTable.GetString(-54452768))
		mb.Append(StringTable.GetString(-54453200))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append(StringTable.GetString(-54453228))
		mb.Append(StringTable.GetString(-54453149))
		mb.Append(StringTable.GetString(-54453069))
		mb.Append(StringTable.GetString(-54453111))
		mb.Append(StringTable.GetString(-54453014))
		mb.Append(StringTable.GetString(-54458108))
		mb.Append("}"c)

		Return mb.ToString

	End Function

	''' <summary>
	''' This takes no inputs and returns identical text on every call.
	''' </summary>
	Private Function BuildContactRow()

		Dim mb As New StringBuilder(StringTable.GetString(-54453051))
		mb.Append(StringTable.GetString(-54453456))
		mb.Append(StringTable.GetString(-54453487))
		mb.Append(StringTable.GetString(-54453381))
		mb.Append(StringTable.GetString(-54453404))
		mb.Append(StringTable.GetString(-54453426))
		mb.Append(StringTable.GetString(-54453334))
		mb.Append(StringTable.GetString(-54453355))
		mb.Append(StringTable.GetString(-54453250))
		mb.Append(StringTable.GetString(-54446697))
		mb.Append(StringTable.GetString(-54453274))
		mb.Append(StringTable.GetString(-54453728))
		mb.Append(StringTable.GetString(-54453760))
		mb.Append(StringTable.GetString(-54453653))
		mb.Append(StringTable.GetString(-54453684))
		mb.Append(StringTable.GetString(-54453600))
		mb.Append(StringTable.GetString(-54453543))
		mb.Append(StringTable.GetString(-54454012))
		mb.Append(StringTable.GetString(-54453826))
		mb.Append(StringTable.GetString(-54453771))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54454272))
		mb.Append(StringTable.GetString(-54454171))
		mb.Append(StringTable.GetString(-54454199))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54454071))
		mb.Append(StringTable.GetString(-54454481))
		mb.Append(StringTable.GetString(-54454525))
		mb.Append(StringTable.GetString(-54454425))
		mb.Append(StringTable.GetString(-54454341))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append(StringTable.GetString(-54454668))
		mb.Append(StringTable.GetString(-54454682))
		mb.Append(StringTable.GetString(-54454533))
		mb.Append(StringTable.GetString(-54455012))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54454863))
		mb.Append(StringTable.GetString(-54454877))
		mb.Append(StringTable.GetString(-54454891))
		mb.Append(StringTable.GetString(-54454906))
		mb.Append(StringTable.GetString(-54454805))
		mb.Append(StringTable.GetString(-54454818))
		mb.Append(StringTable.GetString(-54453250))
		mb.Append(StringTable.GetString(-54454841))
		mb.Append(StringTable.GetString(-54455272))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54454891))
		mb.Append(StringTable.GetString(-54455172))
		mb.Append(StringTable.GetString(-54455200))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54455226))
		mb.Append(StringTable.GetString(-54455135))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54454863))
		mb.Append(StringTable.GetString(-54455160))
		mb.Append(StringTable.GetString(-54453250))
		mb.Append(StringTable.GetString(-54447231))
		mb.Append(StringTable.GetString(-54455043))
		mb.Append(StringTable.GetString(-54455085))
		mb.Append(StringTable.GetString(-54455522))
		mb.Append(StringTable.GetString(-54455459))
		mb.Append(StringTable.GetString(-54455400))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54455160))
		mb.Append(StringTable.GetString(-54455321))
		mb.Append(StringTable.GetString(-54455752))
		mb.Append(StringTable.GetString(-54455796))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54454906))
		mb.Append(StringTable.GetString(-54455702))
		mb.Append(StringTable.GetString(-54455714))
		mb.Append(StringTable.GetString(-54455618))
		mb.Append(StringTable.GetString(-54455646))
		mb.Append(StringTable.GetString(-54455614))
		mb.Append(StringTable.GetString(-54455966))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54454805))
		mb.Append(StringTable.GetString(-54454818))
		mb.Append(StringTable.GetString(-54455934))
		mb.Append(StringTable.GetString(-54455714))
		mb.Append(StringTable.GetString(-54455827))
		mb.Append(StringTable.GetString(-54455854))
		mb.Append(StringTable.GetString(-54456265))
		mb.Append(StringTable.GetString(-54456311))
		mb.Append(StringTable.GetString(-54456213))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54456243))
		mb.Append(StringTable.GetString(-54456130))
		mb.Append(StringTable.GetString(-54456166))
		mb.Append(StringTable.GetString(-54456185))
		mb.Append(StringTable.GetString(-54456101))
		mb.Append(StringTable.GetString(-54399169))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399213))
		mb.Append(StringTable.GetString(-54399116))
		mb.Append(StringTable.GetString(-54399160))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399053))
		mb.Append(StringTable.GetString(-54399068))
		mb.Append(StringTable.GetString(-54399103))
		mb.Append(StringTable.GetString(-54457484))
		mb.Append(StringTable.GetString(-54398998))
		mb.Append(StringTable.GetString(-54399026))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399454))
		mb.Append(StringTable.GetString(-54399481))
		mb.Append(StringTable.GetString(-54399397))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399424))
		mb.Append(StringTable.GetString(-54399326))
		mb.Append(StringTable.GetString(-54399353))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399263))
		mb.Append(StringTable.GetString(-54399277))
		mb.Append(StringTable.GetString(-54399685))
		mb.Append(StringTable.GetString(-54457484))
		mb.Append(StringTable.GetString(-54398998))
		mb.Append(StringTable.GetString(-54399026))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399708))
		mb.Append(StringTable.GetString(-54445673))
		mb.Append(StringTable.GetString(-54445588))
		mb.Append(StringTable.GetString(-54399735))
		mb.Append(StringTable.GetString(-54399629))
		mb.Append(StringTable.GetString(-54399654))
		mb.Append(StringTable.GetString(-54399566))
		mb.Append(StringTable.GetString(-54399606))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399518))
		mb.Append(StringTable.GetString(-54399550))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399955))
		mb.Append(StringTable.GetString(-54399997))
		mb.Append(StringTable.GetString(-54399898))
		mb.Append(StringTable.GetString(-54445588))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54399809))
		mb.Append(StringTable.GetString(-54399848))
		mb.Append(StringTable.GetString(-54399867))
		mb.Append(StringTable.GetString(-54399761))
		mb.Append(StringTable.GetString(-54399800))
		mb.Append(StringTable.GetString(-54400208))
		mb.Append(StringTable.GetString(-54400228))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54400138))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400163))
		mb.Append(StringTable.GetString(-54400082))
		mb.Append(StringTable.GetString(-54400125))
		mb.Append(StringTable.GetString(-54400025))
		mb.Append(StringTable.GetString(-54400484))
		mb.Append(StringTable.GetString(-54400325))
		mb.Append(StringTable.GetString(-54400267))
		mb.Append(StringTable.GetString(-54400728))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54400672))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54400591))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54400975))
		mb.Append(StringTable.GetString(-54400997))
		mb.Append(StringTable.GetString(-54401019))
		mb.Append(StringTable.GetString(-54399809))
		mb.Append(StringTable.GetString(-54400914))
		mb.Append(StringTable.GetString(-54400947))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400854))
		mb.Append(StringTable.GetString(-54400881))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54401019))
		mb.Append(StringTable.GetString(-54400797))
		mb.Append(StringTable.GetString(-54400817))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54401243))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400163))
		mb.Append(StringTable.GetString(-54401272))
		mb.Append(StringTable.GetString(-54401171))
		mb.Append(StringTable.GetString(-54401215))
		mb.Append(StringTable.GetString(-54401146))
		mb.Append(StringTable.GetString(-54401499))
		mb.Append(StringTable.GetString(-54401441))
		mb.Append(StringTable.GetString(-54401390))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54401334))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54401765))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54401637))
		mb.Append(StringTable.GetString(-54401659))
		mb.Append(StringTable.GetString(-54401553))
		mb.Append(StringTable.GetString(-54399848))
		mb.Append(StringTable.GetString(-54401592))
		mb.Append(StringTable.GetString(-54401993))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54402028))
		mb.Append(StringTable.GetString(-54401943))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54401553))
		mb.Append(StringTable.GetString(-54401971))
		mb.Append(StringTable.GetString(-54401879))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54401905))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400163))
		mb.Append(StringTable.GetString(-54401805))
		mb.Append(StringTable.GetString(-54401836))
		mb.Append(StringTable.GetString(-54402264))
		mb.Append(StringTable.GetString(-54402207))
		mb.Append(StringTable.GetString(-54402164))
		mb.Append(StringTable.GetString(-54402106))
		mb.Append(StringTable.GetString(-54402435))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54402379))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54402430))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54402814))
		mb.Append(StringTable.GetString(-54402707))
		mb.Append(StringTable.GetString(-54402732))
		mb.Append(StringTable.GetString(-54399867))
		mb.Append(StringTable.GetString(-54402626))
		mb.Append(StringTable.GetString(-54402662))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54402568))
		mb.Append(StringTable.GetString(-54402595))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54402732))
		mb.Append(StringTable.GetString(-54403023))
		mb.Append(StringTable.GetString(-54403046))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54402960))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400163))
		mb.Append(StringTable.GetString(-54402969))
		mb.Append(StringTable.GetString(-54402888))
		mb.Append(StringTable.GetString(-54402916))
		mb.Append(StringTable.GetString(-54402859))
		mb.Append(StringTable.GetString(-54395024))
		mb.Append(StringTable.GetString(-54394966))
		mb.Append(StringTable.GetString(-54394911))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54395367))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54395274))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54395146))
		mb.Append(StringTable.GetString(-54395184))
		mb.Append(StringTable.GetString(-54395590))
		mb.Append(StringTable.GetString(-54399761))
		mb.Append(StringTable.GetString(-54395609))
		mb.Append(StringTable.GetString(-54395646))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54395549))
		mb.Append(StringTable.GetString(-54395580))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54395590))
		mb.Append(StringTable.GetString(-54395496))
		mb.Append(StringTable.GetString(-54395516))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54395430))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400163))
		mb.Append(StringTable.GetString(-54395444))
		mb.Append(StringTable.GetString(-54395871))
		mb.Append(StringTable.GetString(-54395899))
		mb.Append(StringTable.GetString(-54395718))
		mb.Append(StringTable.GetString(-54395687))
		mb.Append(StringTable.GetString(-54396141))
		mb.Append(StringTable.GetString(-54396074))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54396018))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54395937))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54396321))
		mb.Append(StringTable.GetString(-54396348))
		mb.Append(StringTable.GetString(-54396243))
		mb.Append(StringTable.GetString(-54399800))
		mb.Append(StringTable.GetString(-54396267))
		mb.Append(StringTable.GetString(-54396161))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54396197))
		mb.Append(StringTable.GetString(-54396612))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54396243))
		mb.Append(StringTable.GetString(-54396656))
		mb.Append(StringTable.GetString(-54396549))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54396591))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54400163))
		mb.Append(StringTable.GetString(-54396604))
		mb.Append(StringTable.GetString(-54396519))
		mb.Append(StringTable.GetString(-54396419))
		mb.Append(StringTable.GetString(-54396878))
		mb.Append(StringTable.GetString(-54396847))
		mb.Append(StringTable.GetString(-54396789))
		mb.Append(StringTable.GetString(-54396722))
		mb.Append(StringTable.GetString(-54454227))
		mb.Append(StringTable.GetString(-54397178))
		mb.Append(StringTable.GetString(-54454106))
		mb.Append(StringTable.GetString(-54397097))
		mb.Append(StringTable.GetString(-54454725))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54396969))
		mb.Append(StringTable.GetString(-54397391))
		mb.Append(StringTable.GetString(-54397413))
		mb.Append(StringTable.GetString(-54397436))
		mb.Append(StringTable.GetString(-54397343))
		mb.Append(StringTable.GetString(-54397364))
		mb.Append(StringTable.GetString(-54447053))
		mb.Append(StringTable.GetString(-54397267))
		mb.Append(StringTable.GetString(-54397298))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54397413))
		mb.Append(StringTable.GetString(-54400208))
		mb.Append(StringTable.GetString(-54397214))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54397640))
		mb.Append(StringTable.GetString(-54397654))
		mb.Append(StringTable.GetString(-54397683))
		mb.Append(StringTable.GetString(-54397578))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54397612))
		mb.Append(StringTable.GetString(-54397528))
		mb.Append(StringTable.GetString(-54446238))
		mb.Append(StringTable.GetString(-54397443))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54397458))
		mb.Append(StringTable.GetString(-54397494))
		mb.Append(StringTable.GetString(-54397913))
		mb.Append(StringTable.GetString(-54397952))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54397842))
		mb.Append(StringTable.GetString(-54397878))
		mb.Append(StringTable.GetString(-54397683))
		mb.Append(StringTable.GetString(-54397578))
		mb.Append("}"c)
		mb.Append(StringTable.GetString(-54397785))
		mb.Append(StringTable.GetString(-54397824))
		mb.Append(StringTable.GetString(-54397734))
		mb.Append(StringTable.GetString(-54397753))
		mb.Append("}"c)

		Return mb.ToString

	End Function

	''' <summary>
	''' This starts with the same three pieces that close BuildHtmlMessage, then adds its own final
	''' piece in place of the one used there. With no As clause it returns Object holding the
	''' String.
	''' </summary>
	Friend Function BuildSignature()
		Dim mb As StringBuilder = New StringBuilder(StringTable.GetString(-54438507))
		mb.Append(StringTable.GetString(-54438826))
		mb.Append(StringTable.GetString(-54392556))
		mb.Append(StringTable.GetString(-54398171))
		Return mb.ToString
	End Function

	Friend Function BuildTemplateBody(message As String, details As String, toolName As String) As String

		Dim mb As StringBuilder = New StringBuilder

		Dim productName As String = Nothing
		Dim supportName As String = Nothing

		Dim tool As String = toolName

		Select Case tool

			' A toolName that matches neither case leaves productName and supportName as Nothing.
			' The & operator treats Nothing as an empty string, so the text is still built, with
			' those slots blank, rather than throwing.
			Case StringTable.GetString(-54398200)
				productName = StringTable.GetString(-54398094)
				supportName = StringTable.GetString(-54398111)

			' Both tools share the same support name string. Only the product name differs between
			' them.
			Case StringTable.GetString(-54398202)
				productName = StringTable.GetString(-54398117)
				supportName = StringTable.GetString(-54398111)

		End Select

		' toolName is inserted verbatim whether or not it matched one of the cases above.
		mb.Append(StringTable.GetString(-54398122) & toolName & StringTable.GetString(-54398048))
		mb.Append(StringTable.GetString(-54392535))
		mb.Append(StringTable.GetString(-54398455))
		mb.Append(StringTable.GetString(-54398278) & productName & StringTable.GetString(-54398308) & productName & StringTable.GetString(-54398919) & supportName & StringTable.GetString(-54398956))
		' details is placed ahead of message in the output, even though message comes first in the
		' parameter list.
		mb.Append(StringTable.GetString(-54398962) & details & StringTable.GetString(-54398730) & message & StringTable.GetString(-54398751))
		mb.Append(StringTable.GetString(-54438507))
		mb.Append(StringTable.GetString(-54398758))


		Return mb.ToString

	End Function

	''' <summary>
	''' The return value reflects only whether an exception escaped. The log database and table are
	''' fixed here and cannot be chosen by the caller.
	''' </summary>
	Friend Function SendEmail(senderName As String, senderAddress As String, recipients As List(Of String), databaseSource As Integer) As Boolean

		Dim result As Boolean = False

		' The database and table names come from the string table, so every message sent through
		' SendEmail logs to the same place.
		Dim databaseName As String = StringTable.GetString(-54398778)
		Dim logTable As String = StringTable.GetString(-54407383)

		' Empty lists are passed rather than Nothing, so the dispatch never receives Nothing for
		' CC or BCC from this path.
		Dim ccList As New List(Of String)
		Dim bccList As New List(Of String)


		Try

			' This is a fire-and-forget send. It does not wait for the result and carries no
			' attachments, no attachment path, and empty CC and BCC lists. The sender name and
			' address double as the reply name and address, and they are captured before
			' DispatchEmail applies any local sender override.
			DispatchEmail(senderName, senderAddress, recipients, senderName, senderAddress, ccList, bccList, databaseName, logTable, String.Empty, databaseSource,
				  False, Nothing, False, StringTable.GetString(-54407349))

			' This only records that DispatchEmail did not throw. Its Boolean return value is
			' discarded here, so a send that returns False without an exception still yields True
			' from this method.
			result = True

		Catch ex As Exception
			' Only the exception message is logged, not the stack trace, under event id 34001 and
			' category 34.
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54407355) & ex.Message, 34001, 34, 0)
			' This settings update runs only on the failure path, after the error has been logged.
			AdvantageCommonCode.Settings.updateSettings(Nothing)
		End Try

		Return result

	End Function

	''' <summary>
	''' The message type is fixed for this method. Callers supply only the e-mail itself.
	''' </summary>
	Friend Function SendPostmarkEmail(email As PostmarkEmailTO) As SendPostmarkEmailResponse

		' There is no Try here. Failures from HttpRequester.rq or from JSON deserialization
		' propagate to the caller. The request and the response use the same
		' JsonSettings.DefaultOptions, so property naming matches in both directions.
		Return JsonConvert.DeserializeObject(Of SendPostmarkEmailResponse)(HttpRequester.SendRequest(BuildPostmarkRequest(StringTable.GetString(-54407283), email)), JsonSettings.DefaultOptions)

	End Function

	Private Function BuildPostmarkRequest(messageType As String, email As PostmarkEmailTO) As String

		' The licence id is fetched on each request rather than cached. companyId is always sent
		' as 0, and version comes from the request constructor as 1.
		Return JsonConvert.SerializeObject(New SendPostmarkEmailWebRequest() With {
																				.messageType = messageType,
																				.licenceId = AdvantageCommonCode.Licencing.Licence.getLicence().id,
																				.companyId = 0,
																				.theEmail = email}, JsonSettings.DefaultOptions)

	End Function

	''' <summary>
	''' This applies the local sender override, gathers transport settings, builds one EmailDispatch
	''' per call and returns the result of its Send. The comment above describes only the sender
	''' address; the other settings are always taken from local configuration.
	''' </summary>
	Friend Function DispatchEmail(senderName As String, senderAddress As String, recipients As List(Of String), replyName As String, replyAddress As String, ccList As List(Of String), bccList As List(Of String),
					 databaseName As String, logTable As String, attachmentPath As String, databaseSource As Integer, waitForResult As Boolean, attachments As List(Of String),
					 includeAttachments As Boolean, sourceName As String) As Boolean
		'If local machine setting is set use that otherwise use set email address from the hub 
		Dim localAddress As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436560))

		' VB string comparison treats Nothing as equal to String.Empty, so a missing setting and
		' an empty setting both keep the passed-in address. Only the sender address is replaced.
		' The sender name and the reply address stay as passed, so in the SendEmail path the reply
		' address keeps the caller's address even when a local override is active.
		If localAddress <> String.Empty Then
			senderAddress = localAddress
		End If

		' All server, credential, port, SSL and source settings are read on every call. A changed
		' setting applies to the next send without reloading anything. Port and the two offsets go
		' through getNumericValue, and SSL goes through getBooleanValue.
		Dim dispatch As Email.EmailDispatch = New Email.EmailDispatch(senderName, senderAddress, recipients, replyName, replyAddress, ccList, bccList, databaseName, logTable, attachmentPath,
										 AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436218)),
										 sourceName,
										 AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436127)),
										 AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54436144)),
										 AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54436159)),
										 AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436579)),
										 AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436593)),
										 AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54407179)),
										 AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54407193)),
										 AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54407218)),
										 attachments, includeAttachments)

		' databaseSource and waitForResult are passed through unchanged. The Boolean returned is
		' whatever Send reports.
		Return dispatch.Send(databaseSource, waitForResult)

	End Function

	''' <summary>
	''' The public property names of these classes are the JSON field names sent to and read from
	''' the e-mail web API. Renaming a property changes the wire format, and the attribute here
	''' keeps those names as written.
	''' </summary>
	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class PostmarkAttachment

		''' <summary>
		''' A public parameterless constructor lets Json.NET create the object before filling in its
		''' properties.
		''' </summary>
		Public Sub New()
		End Sub

		Public Property name As String

		Public Property contentType As String

		Public Property content As String

	End Class

	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class PostmarkEmailTO

		Public Sub New()
		End Sub

		Public Property fromName As String

		Public Property fromEmailAddress As String

		''' <summary>
		''' Recipients travel here as a single string, unlike the List(Of String) used by the
		''' locally configured path.
		''' </summary>
		Public Property toEmailAddressList As String

		Public Property subject As String

		Public Property html As String

		Public Property attachments As List(Of Email.PostmarkAttachment)

		Public Property sourceApp As String

	End Class

	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class SendPostmarkEmailResponse

		Public Sub New()
		End Sub

		''' <summary>
		''' success and message must match the field names in the web API's JSON response, or they
		''' stay at their defaults (False and Nothing).
		''' </summary>
		Public Property success As Boolean

		Public Property message As String

	End Class

	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class SendPostmarkEmailWebRequest

		''' <summary>
		''' Setting version in the constructor means every new request carries 1. A deserialized
		''' instance whose JSON lacks the field also keeps 1.
		''' </summary>
		Public Sub New()
			version = 1
		End Sub

		Public Property version As Integer

		Public Property messageType As String

		''' <summary>
		''' licenceId is an Integer, so the licence id must fit that type when it is serialized.
		''' </summary>
		Public Property licenceId As Integer

		Public Property companyId As Integer

		Public Property theEmail As Email.PostmarkEmailTO

	End Class

End Module
