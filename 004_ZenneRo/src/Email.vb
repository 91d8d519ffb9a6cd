' Builds HTML e-mail markup by joining fixed text fragments that StringTable returns for numeric
' keys, and sends mail in two ways: through EmailDispatch, or as a JSON request to an HTTP
' endpoint. BuildHtmlMessage wraps BuildMessageBody. BuildMessageBody always adds
' BuildBrandHeader, and adds BuildBanner, BuildServiceLine and BuildDivider only when a banner is
' asked for. In every builder the output order is the order of the Append calls, so moving a line
' moves that markup. SendEmail and DispatchEmail gather sender, recipient and machine settings
' into an EmailDispatch and call its Send, and the EmailDispatch constructor prepares the message
' before it stores the connection settings. SendPostmarkEmail serializes a
' SendPostmarkEmailWebRequest wrapped around a PostmarkEmailTO and parses the reply into a
' SendPostmarkEmailResponse.
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' The functions here are module-level, so callers use them without an instance, while the nested
''' classes are named with the Email prefix, as DispatchEmail does for Email.EmailDispatch.
''' </summary>
Module Email

	Partial Friend NotInheritable Class EmailDispatch

		''' <summary>
		''' The constructor never assigns this, so a new instance starts with a status of 0.
		''' </summary>
		Private _status As Integer
		Private _senderName As String
		Private _senderAddress As String
		''' <summary>
		''' The caller's List instance is kept as it is, not copied, so changes the caller makes to
		''' the list after construction are visible through this field.
		''' </summary>
		Private _recipients As List(Of String)
		Private _replyName As String
		Private _replyAddress As String
		''' <summary>
		''' SendEmail always passes new empty lists for the cc and bcc fields, never Nothing, so
		''' code reading them from that path can iterate without a null check.
		''' </summary>
		Private _ccList As List(Of String)
		Private _bccList As List(Of String)
		''' <summary>
		''' SendEmail fills the database name and log table from StringTable entries; DispatchEmail
		''' passes through whatever its caller gives.
		''' </summary>
		Private _databaseName As String
		Private _logTable As String
		''' <summary>
		''' SendEmail passes String.Empty here, so on that path no attachment folder is named.
		''' </summary>
		Private _attachmentPath As String
		''' <summary>
		''' The Nothing and False initializers are overwritten by the constructor, which assigns
		''' both attachment fields from its arguments; SendEmail passes Nothing and False.
		''' </summary>
		Private _attachments As List(Of String) = Nothing
		Private _includeAttachments As Boolean = False
		''' <summary>
		''' The constructor never sets this, so it stays Nothing on a new instance.
		''' </summary>
		Private _rows As List(Of List(Of String)) = Nothing
		''' <summary>
		''' The fields from here down to _sourceSetting are assigned only after PrepareMessage has
		''' returned, so while PrepareMessage runs they still hold these initial values (Nothing, 0
		''' or False).
		''' </summary>
		Private _server As String = Nothing
		Private _sourceName As String = Nothing
		Private _password As String = Nothing
		''' <summary>
		''' DispatchEmail fills this from a numeric setting, so a missing setting reaches Send as
		''' whatever getNumericValue returns, not as this initializer.
		''' </summary>
		Private _port As Integer = 0
		Private _useSsl As Boolean = False
		Private _sourceApp As String = Nothing
		Private _sourceConnection As String = Nothing
		Private _sourceSetting As String = Nothing
		''' <summary>
		''' Both offsets come from numeric machine settings read in DispatchEmail and are also set
		''' after PrepareMessage.
		''' </summary>
		Private _tempOffset As Integer
		Private _invoiceOffset As Integer
		''' <summary>
		''' The constructor never assigns or starts a thread here, so _worker is Nothing on a new
		''' instance.
		''' </summary>
		Private _worker As Threading.Thread = Nothing

		''' <summary>
		''' Takes 22 positional parameters, and many of them are Strings or Integers next to each
		''' other. DispatchEmail passes them by position, so reordering parameters of the same type
		''' would silently swap values, such as server and password, with no compiler error.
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

			' PrepareMessage runs after the sender, recipient, reply, list, database, log and
			' attachment fields are set, and before any connection setting is set. Anything it
			' reads must come from the first group. Moving this call below the next block would
			' change what it sees.
			PrepareMessage()

			' From here on, only connection and source values are stored, so none of them can
			' influence PrepareMessage.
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
	''' Produces a complete page: a full body with banner, followed by a fixed closing block in
	''' which role is inserted. For example, role "Manager" is placed between two fixed fragments as
	''' plain text, and any markup characters in role reach the output unchanged.
	''' </summary>
	Friend Function BuildHtmlMessage(role As String, subject As String) As String

		Dim markup As StringBuilder = New StringBuilder

		' Always passes True for fullPage and showBanner, so this message always has the outer
		' wrapper, the banner, the service line, the divider and the subject section.
		markup.Append(BuildMessageBody(True, True, subject))

		markup.Append(StringTable.GetString(-54438190))
		markup.Append(StringTable.GetString(-54438549))
		markup.Append(StringTable.GetString(-54438556))
		' The VB & operator turns a Nothing role into empty text, so a missing role yields the two
		' fragments side by side rather than an exception.
		markup.Append(StringTable.GetString(-54438585) & role & StringTable.GetString(-54438503))

		markup.Append(StringTable.GetString(-54438507))
		markup.Append(StringTable.GetString(-54438527))
		markup.Append(StringTable.GetString(-54438443))
		' These three fragments are also the first three appended by BuildSignature. The last
		' fragment differs: this method ends with its own closing fragment, while BuildSignature
		' ends with another.
		markup.Append(StringTable.GetString(-54438507))
		markup.Append(StringTable.GetString(-54438826))
		markup.Append(StringTable.GetString(-54392556))
		markup.Append(StringTable.GetString(-54299315))

		' Returns a plain String; the builder is not kept, so every call rebuilds the whole page.
		Return markup.ToString

	End Function

	''' <summary>
	''' fullPage adds an opening block before and a subject section after the common middle.
	''' showBanner adds the banner, the service line and the divider, and also picks the prefix for
	''' the subject line. With both False, the result is the fixed middle fragments, the brand
	''' header and one closing fragment. When fullPage is False, subject is ignored.
	''' </summary>
	Friend Function BuildMessageBody(fullPage As Boolean, showBanner As Boolean, subject As String) As String

		Dim markup As StringBuilder = New StringBuilder

		' These four fragments come only at the very start, so a body built with fullPage False
		' begins directly with the shared middle section.
		If fullPage Then
			markup.Append(StringTable.GetString(-54438846))
			markup.Append(StringTable.GetString(-54438698))
			markup.Append(StringTable.GetString(-54439144))
			markup.Append(StringTable.GetString(-54437535))
		End If

		' This run of fragments is emitted for every combination of flags. Some keys repeat (for
		' example the same fragment appears twice a few lines apart), so editing one StringTable
		' entry changes every place that uses it.
		markup.Append(StringTable.GetString(-54439145))
		markup.Append(StringTable.GetString(-54439101))
		markup.Append(StringTable.GetString(-54439028))
		markup.Append(StringTable.GetString(-54438927))
		markup.Append(StringTable.GetString(-54438941))
		markup.Append(StringTable.GetString(-54438975))
		markup.Append(StringTable.GetString(-54438927))
		markup.Append(StringTable.GetString(-54439399))
		markup.Append(StringTable.GetString(-54439420))
		markup.Append(StringTable.GetString(-54439332))
		markup.Append(StringTable.GetString(-54439352))
		markup.Append(StringTable.GetString(-54439357))
		markup.Append(StringTable.GetString(-54439278))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54439183))
		markup.Append(StringTable.GetString(-54439352))
		markup.Append(StringTable.GetString(-54439189))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54439202))
		markup.Append(StringTable.GetString(-54439638))
		markup.Append(StringTable.GetString(-54439675))


		' The brand header is appended whatever the flags are, and it sits after the shared middle
		' block and before the optional banner.
		markup.Append(BuildBrandHeader())


		' The three banner parts must keep this order, banner, then service line, then divider,
		' because each is appended straight after the previous one with nothing in between.
		If showBanner Then

			markup.Append(BuildBanner())

			' BuildServiceLine returns its StringBuilder, not a String. Append receives it as an
			' Object and adds its current text, so the markup still lands here.
			markup.Append(BuildServiceLine())

			markup.Append(BuildDivider())

		End If


		' This fragment closes the middle section and is appended in every case, including
		' fullPage False.
		markup.Append(StringTable.GetString(-54439589))


		' Everything in this block, including the subject, exists only for full pages.
		If fullPage Then

			markup.Append(StringTable.GetString(-54439604))


			' Starts empty so that a Nothing subject adds no subject markup, while the prefix and
			' suffix fragments are still written.
			Dim subjectLine As String = String.Empty

			' Only Nothing suppresses the subject. An empty string "" still gets wrapped, which
			' produces the opening and closing subject fragments with nothing between them.
			If subject IsNot Nothing Then
				subjectLine = StringTable.GetString(-54439491) & subject & StringTable.GetString(-54265766)
			End If

			' The two branches differ only in the leading fragment and share the same trailing
			' fragment. Example: showBanner True with subject "Invoice" gives the banner-variant
			' prefix, then the wrapped "Invoice", then the common suffix.
			If showBanner Then
				markup.Append(StringTable.GetString(-54439507) & subjectLine & StringTable.GetString(-54439479))
			Else
				markup.Append(StringTable.GetString(-54439488) & subjectLine & StringTable.GetString(-54439479))
			End If


			' These closing fragments end the page opened by the four fragments at the top. They
			' are written only when fullPage is True, so both ends of the wrapper always appear
			' together.
			markup.Append(StringTable.GetString(-54439817))
			markup.Append(StringTable.GetString(-54438549))
			markup.Append(StringTable.GetString(-54439754))

		End If

		' Returns the assembled text; nothing is cached between calls.
		Return markup.ToString

	End Function

	''' <summary>
	''' Takes no input and returns the same text on every call. The builder starts with one
	''' fragment, and the markup is then built from groups that each end with the same shared
	''' fragment. The earlier groups are followed by a line feed, and the later ones are joined
	''' directly.
	''' </summary>
	Private Function BuildBrandHeader() As String

		Dim markup As StringBuilder = New StringBuilder(StringTable.GetString(-54439686))

		markup.Append(StringTable.GetString(-54439701))
		markup.Append(StringTable.GetString(-54439723))
		markup.Append(StringTable.GetString(-54448339))
		markup.Append(StringTable.GetString(-54448383))
		' This key ends every group in the header, and BuildMessageBody also uses it, so changing
		' its StringTable entry affects all of those places at once.
		markup.Append(StringTable.GetString(-54439290))
		' vbLf is a single line-feed character, not a carriage return plus line feed, so the
		' header's lines are separated by LF only.
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448275))
		markup.Append(StringTable.GetString(-54448291))
		markup.Append(StringTable.GetString(-54448317))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448223))
		markup.Append(StringTable.GetString(-54448237))
		markup.Append(StringTable.GetString(-54448252))
		markup.Append(StringTable.GetString(-54448147))
		markup.Append(StringTable.GetString(-54448183))
		markup.Append(StringTable.GetString(-54448590))
		markup.Append(StringTable.GetString(-54448624))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448536))
		markup.Append(StringTable.GetString(-54448547))
		markup.Append(StringTable.GetString(-54448183))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448455))
		markup.Append(StringTable.GetString(-54448480))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448509))
		markup.Append(StringTable.GetString(-54448430))
		markup.Append(StringTable.GetString(-54448859))
		markup.Append(StringTable.GetString(-54448777))
		markup.Append(StringTable.GetString(-54448711))
		markup.Append(StringTable.GetString(-54448758))
		markup.Append(StringTable.GetString(-54448674))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448698))
		markup.Append(StringTable.GetString(-54449116))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54449028))
		markup.Append(StringTable.GetString(-54449051))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448967))
		markup.Append(StringTable.GetString(-54448987))
		markup.Append(StringTable.GetString(-54449024))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54448915))
		markup.Append(StringTable.GetString(-54448940))
		markup.Append(StringTable.GetString(-54449368))
		markup.Append(StringTable.GetString(-54449396))
		markup.Append(StringTable.GetString(-54449309))
		markup.Append(StringTable.GetString(-54449334))
		markup.Append(StringTable.GetString(-54449247))
		markup.Append(StringTable.GetString(-54449276))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54449189))
		markup.Append(StringTable.GetString(-54449212))
		markup.Append(StringTable.GetString(-54449632))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54449541))
		markup.Append(StringTable.GetString(-54449595))
		markup.Append(StringTable.GetString(-54449521))
		markup.Append(StringTable.GetString(-54449463))
		markup.Append(StringTable.GetString(-54449902))
		markup.Append(StringTable.GetString(-54449825))
		markup.Append(StringTable.GetString(-54449768))
		markup.Append(StringTable.GetString(-54449692))
		markup.Append(StringTable.GetString(-54450144))
		markup.Append(StringTable.GetString(-54448674))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54450065))
		markup.Append(StringTable.GetString(-54450023))
		markup.Append(StringTable.GetString(-54449965))
		' These three fragments appear again, in the same order, later in the header, so one edit
		' to any of them changes both groups.
		markup.Append(StringTable.GetString(-54450420))
		markup.Append(StringTable.GetString(-54450342))
		markup.Append(StringTable.GetString(-54450264))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54450302))
		markup.Append(StringTable.GetString(-54450627))
		markup.Append(StringTable.GetString(-54450572))
		markup.Append(StringTable.GetString(-54450514))
		markup.Append(StringTable.GetString(-54450433))
		markup.Append(StringTable.GetString(-54450484))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54450919))
		markup.Append(StringTable.GetString(-54450863))
		markup.Append(StringTable.GetString(-54450807))
		markup.Append(StringTable.GetString(-54450751))
		markup.Append(StringTable.GetString(-54451079))
		markup.Append(StringTable.GetString(-54451024))
		markup.Append(StringTable.GetString(-54451069))
		markup.Append(StringTable.GetString(-54450990))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54451423))
		markup.Append(StringTable.GetString(-54451354))
		markup.Append(StringTable.GetString(-54451297))
		markup.Append(StringTable.GetString(-54451244))
		markup.Append(StringTable.GetString(-54451699))
		markup.Append(StringTable.GetString(-54451643))
		markup.Append(StringTable.GetString(-54451561))
		markup.Append(StringTable.GetString(-54451495))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54451913))
		markup.Append(StringTable.GetString(-54451868))
		markup.Append(StringTable.GetString(-54451787))
		markup.Append(StringTable.GetString(-54451838))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54451745))
		markup.Append(StringTable.GetString(-54452211))
		markup.Append(StringTable.GetString(-54452131))
		markup.Append(StringTable.GetString(-54452051))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54451975))
		markup.Append(StringTable.GetString(-54444225))
		markup.Append(StringTable.GetString(-54444171))
		markup.Append(StringTable.GetString(-54444118))
		' This is the second use of the three-fragment run that also appears earlier in the
		' header.
		markup.Append(StringTable.GetString(-54450420))
		markup.Append(StringTable.GetString(-54450342))
		markup.Append(StringTable.GetString(-54450264))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(vbLf)
		markup.Append(StringTable.GetString(-54444062))
		markup.Append(StringTable.GetString(-54444519))
		markup.Append(StringTable.GetString(-54444452))
		markup.Append(StringTable.GetString(-54444398))
		markup.Append(StringTable.GetString(-54450514))
		markup.Append(StringTable.GetString(-54450433))
		markup.Append(StringTable.GetString(-54450484))
		markup.Append(StringTable.GetString(-54439290))
		' From here to the end, groups follow each other with no line feed between them. Only
		' whitespace differs, but tests that compare exact output would notice.
		markup.Append(StringTable.GetString(-54444341))
		markup.Append(StringTable.GetString(-54444738))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54444770))
		markup.Append(StringTable.GetString(-54444798))
		markup.Append(StringTable.GetString(-54444703))
		markup.Append(StringTable.GetString(-54444723))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54444610))
		markup.Append(StringTable.GetString(-54444648))
		markup.Append(StringTable.GetString(-54444670))
		markup.Append(StringTable.GetString(-54444563))
		markup.Append(StringTable.GetString(-54444588))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54444648))
		markup.Append(StringTable.GetString(-54444998))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54445024))
		markup.Append(StringTable.GetString(-54445046))
		markup.Append(StringTable.GetString(-54444952))
		markup.Append(StringTable.GetString(-54444723))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54444969))
		markup.Append(StringTable.GetString(-54444873))
		markup.Append(StringTable.GetString(-54444670))
		markup.Append(StringTable.GetString(-54444563))
		markup.Append(StringTable.GetString(-54444588))
		markup.Append(StringTable.GetString(-54439290))
		markup.Append(StringTable.GetString(-54444873))
		markup.Append(StringTable.GetString(-54444998))
		markup.Append(StringTable.GetString(-54439290))

		' The result is a String even though BuildMessageBody would also accept a builder, as it
		' does for BuildServiceLine.
		Return markup.ToString


	End Function

	''' <summary>
	''' Has no As clause, so its declared return type is Object; the value is still the String from
	''' ToString. Closing brace characters are appended as char literals between fragments instead
	''' of coming from the table, so a group and its brace must be moved or removed together.
	''' </summary>
	Private Function BuildBanner()

		' The constructor's initial value is the first fragment; the Append calls continue from
		' it.
		Dim markup As StringBuilder = New StringBuilder(StringTable.GetString(-54444905))
		markup.Append(StringTable.GetString(-54444808))
		' A char literal appended directly. Each of these braces follows the fragments before it
		' in the same group.
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54444819))
		markup.Append(StringTable.GetString(-54444839))
		markup.Append(StringTable.GetString(-54444858))
		markup.Append(StringTable.GetString(-54445279))
		markup.Append(StringTable.GetString(-54445306))
		markup.Append(StringTable.GetString(-54445221))
		' This fragment and the one before it also appear at the start of the banner and again
		' near its middle; they are shared keys, not new text.
		markup.Append(StringTable.GetString(-54444808))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445235))
		markup.Append(StringTable.GetString(-54445079))
		markup.Append(StringTable.GetString(-54445090))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445118))
		markup.Append(StringTable.GetString(-54445528))
		markup.Append(StringTable.GetString(-54445552))
		markup.Append(StringTable.GetString(-54445443))
		markup.Append(StringTable.GetString(-54445466))
		markup.Append(StringTable.GetString(-54445503))
		markup.Append(StringTable.GetString(-54445398))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445417))
		' The same pair of fragments used near the top of the banner appears here again, followed
		' by another shared fragment and a new group.
		markup.Append(StringTable.GetString(-54445221))
		markup.Append(StringTable.GetString(-54444808))
		markup.Append(StringTable.GetString(-54444839))
		markup.Append(StringTable.GetString(-54445314))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445356))
		markup.Append(StringTable.GetString(-54445376))
		markup.Append(StringTable.GetString(-54445770))
		markup.Append(StringTable.GetString(-54445804))
		markup.Append(StringTable.GetString(-54445713))
		markup.Append(StringTable.GetString(-54445742))
		markup.Append(StringTable.GetString(-54445635))
		markup.Append(StringTable.GetString(-54445664))
		markup.Append(StringTable.GetString(-54445673))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445569))
		markup.Append(StringTable.GetString(-54445588))
		' This key is also used in BuildServiceLine, so changing it changes both the banner and
		' the service line.
		markup.Append(StringTable.GetString(-54445613))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446019))
		markup.Append(StringTable.GetString(-54446037))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446063))
		markup.Append(StringTable.GetString(-54446069))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445961))
		markup.Append(StringTable.GetString(-54445979))
		markup.Append(StringTable.GetString(-54446002))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54445917))
		markup.Append(StringTable.GetString(-54445924))
		markup.Append(StringTable.GetString(-54445828))
		markup.Append(StringTable.GetString(-54445859))
		markup.Append(StringTable.GetString(-54446279))
		markup.Append(StringTable.GetString(-54446290))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446212))
		markup.Append(StringTable.GetString(-54446238))
		markup.Append(StringTable.GetString(-54446250))
		markup.Append(StringTable.GetString(-54446155))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446177))
		markup.Append(StringTable.GetString(-54446200))
		markup.Append(StringTable.GetString(-54446096))
		markup.Append(StringTable.GetString(-54446123))
		' This fragment already closed an earlier group in the banner; it is reused to close the
		' final group before the last brace.
		markup.Append(StringTable.GetString(-54446037))
		markup.Append("}"c)

		Return markup.ToString

	End Function

	''' <summary>
	''' Has no As clause and returns the StringBuilder itself rather than its text. BuildMessageBody
	''' passes the result to Append, which adds the builder's current content, so a new caller that
	''' needs a String must call ToString on it.
	''' </summary>
	Private Function BuildServiceLine()

		Dim markup As New StringBuilder(StringTable.GetString(-54446536))
		markup.Append(StringTable.GetString(-54446548))
		markup.Append(StringTable.GetString(-54446569))
		markup.Append(StringTable.GetString(-54446479))
		markup.Append(StringTable.GetString(-54446502))
		' A fragment shared with BuildBanner, so the two sections stay alike when this table entry
		' changes.
		markup.Append(StringTable.GetString(-54445588))
		markup.Append(StringTable.GetString(-54446521))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446431))
		markup.Append(StringTable.GetString(-54446442))
		markup.Append(StringTable.GetString(-54446350))
		markup.Append(StringTable.GetString(-54446383))
		markup.Append(StringTable.GetString(-54446785))
		markup.Append(StringTable.GetString(-54446819))
		markup.Append(StringTable.GetString(-54446726))
		markup.Append(StringTable.GetString(-54446754))
		' A fragment also used in BuildBanner and BuildContactRow.
		markup.Append(StringTable.GetString(-54445673))
		markup.Append(StringTable.GetString(-54446665))
		markup.Append(StringTable.GetString(-54446697))
		markup.Append(StringTable.GetString(-54446605))
		markup.Append(StringTable.GetString(-54446626))
		' This key appears several times here and in BuildContactRow as a shared building block,
		' so any change to it spreads to all of those groups.
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54447077))
		markup.Append(StringTable.GetString(-54447101))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447014))
		markup.Append(StringTable.GetString(-54446919))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446943))
		markup.Append(StringTable.GetString(-54447077))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446961))
		markup.Append(StringTable.GetString(-54446868))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54446785))
		markup.Append(StringTable.GetString(-54446889))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447298))
		markup.Append(StringTable.GetString(-54447335))
		markup.Append(StringTable.GetString(-54447353))
		markup.Append(StringTable.GetString(-54447260))
		markup.Append(StringTable.GetString(-54447292))
		markup.Append(StringTable.GetString(-54447196))
		markup.Append(StringTable.GetString(-54447231))
		markup.Append(StringTable.GetString(-54447122))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54447565))
		markup.Append(StringTable.GetString(-54445673))
		markup.Append(StringTable.GetString(-54447590))
		markup.Append(StringTable.GetString(-54445588))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447616))
		markup.Append(StringTable.GetString(-54447519))
		markup.Append(StringTable.GetString(-54447544))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447433))
		markup.Append(StringTable.GetString(-54447565))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447465))
		markup.Append(StringTable.GetString(-54447370))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447292))
		markup.Append(StringTable.GetString(-54447407))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447816))
		markup.Append(StringTable.GetString(-54447833))
		markup.Append(StringTable.GetString(-54447868))
		markup.Append(StringTable.GetString(-54447771))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447683))
		markup.Append(StringTable.GetString(-54447718))
		markup.Append(StringTable.GetString(-54447619))
		markup.Append(StringTable.GetString(-54447652))
		markup.Append("}"c)
		' The opening fragment of this group repeats the one used two groups earlier. The two
		' groups have the same shape but different middle fragments.
		markup.Append(StringTable.GetString(-54447816))
		markup.Append(StringTable.GetString(-54448079))
		markup.Append(StringTable.GetString(-54448109))
		markup.Append(StringTable.GetString(-54448012))
		markup.Append(StringTable.GetString(-54448056))
		markup.Append(StringTable.GetString(-54447771))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54447683))
		markup.Append(StringTable.GetString(-54447956))
		markup.Append(StringTable.GetString(-54447988))
		markup.Append(StringTable.GetString(-54447889))
		markup.Append(StringTable.GetString(-54447933))
		markup.Append(StringTable.GetString(-54456538))
		markup.Append(StringTable.GetString(-54456452))
		markup.Append(StringTable.GetString(-54456493))
		markup.Append(StringTable.GetString(-54456407))
		markup.Append(StringTable.GetString(-54456434))
		markup.Append(StringTable.GetString(-54456348))
		markup.Append(StringTable.GetString(-54456771))
		markup.Append(StringTable.GetString(-54456811))
		markup.Append(StringTable.GetString(-54456728))
		markup.Append(StringTable.GetString(-54456754))
		markup.Append(StringTable.GetString(-54447652))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54456666))
		markup.Append(StringTable.GetString(-54456701))
		markup.Append(StringTable.GetString(-54456594))
		' This fragment closes three groups in a row, each with different leading fragments, so
		' those groups share the same ending.
		markup.Append(StringTable.GetString(-54456625))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457033))
		markup.Append(StringTable.GetString(-54456625))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457070))
		markup.Append(StringTable.GetString(-54456971))
		markup.Append(StringTable.GetString(-54456625))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457011))
		markup.Append(StringTable.GetString(-54456913))
		markup.Append(StringTable.GetString(-54456957))
		markup.Append(StringTable.GetString(-54456857))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457288))
		markup.Append(StringTable.GetString(-54457309))
		markup.Append(StringTable.GetString(-54457330))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457233))
		markup.Append(StringTable.GetString(-54457268))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457180))
		markup.Append(StringTable.GetString(-54457203))
		markup.Append(StringTable.GetString(-54457112))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457143))
		markup.Append(StringTable.GetString(-54457548))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457588))
		markup.Append(StringTable.GetString(-54457484))
		markup.Append(StringTable.GetString(-54457528))
		markup.Append(StringTable.GetString(-54457429))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457449))
		markup.Append(StringTable.GetString(-54457348))
		markup.Append(StringTable.GetString(-54457390))
		markup.Append(StringTable.GetString(-54457801))
		markup.Append("}"c)

		' Returns the builder object, not a String. The Object return type lets this compile, and
		' the single caller appends it directly.
		Return markup

	End Function

	''' <summary>
	''' Returns a String built from fragments, most of them separated by the same repeated fragment
	''' key. The whole run ends with one literal closing brace.
	''' </summary>
	Private Function BuildDivider()

		Dim markup As New StringBuilder(StringTable.GetString(-54457835))
		markup.Append(StringTable.GetString(-54457729))
		markup.Append(StringTable.GetString(-54457756))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54457672))
		markup.Append(StringTable.GetString(-54457691))
		markup.Append(StringTable.GetString(-54457609))
		markup.Append(StringTable.GetString(-54457655))
		markup.Append(StringTable.GetString(-54458065))
		' This separator key appears between most groups in the divider; changing it in
		' StringTable changes every separator at once.
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54457986))
		markup.Append(StringTable.GetString(-54458027))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54457930))
		markup.Append(StringTable.GetString(-54457983))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54457888))
		markup.Append(StringTable.GetString(-54457915))
		markup.Append(StringTable.GetString(-54458329))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54458246))
		markup.Append(StringTable.GetString(-54458329))
		markup.Append(StringTable.GetString(-54458285))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54458200))
		markup.Append(StringTable.GetString(-54458226))
		markup.Append(StringTable.GetString(-54458140))
		markup.Append(StringTable.GetString(-54458562))
		markup.Append(StringTable.GetString(-54457915))
		markup.Append(StringTable.GetString(-54458608))
		markup.Append(StringTable.GetString(-54458517))
		markup.Append(StringTable.GetString(-54458329))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54458557))
		markup.Append(StringTable.GetString(-54458474))
		markup.Append(StringTable.GetString(-54458403))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54458832))
		markup.Append(StringTable.GetString(-54458866))
		markup.Append(StringTable.GetString(-54457915))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54458788))
		markup.Append(StringTable.GetString(-54458709))
		markup.Append(StringTable.GetString(-54458649))
		markup.Append(StringTable.GetString(-54459086))
		markup.Append(StringTable.GetString(-54459039))
		markup.Append(StringTable.GetString(-54458946))
		markup.Append(StringTable.GetString(-54458890))
		markup.Append(StringTable.GetString(-54458940))
		markup.Append(StringTable.GetString(-54459278))
		markup.Append(StringTable.GetString(-54459328))
		markup.Append(StringTable.GetString(-54459138))
		markup.Append(StringTable.GetString(-54459187))
		markup.Append(StringTable.GetString(-54459645))
		markup.Append(StringTable.GetString(-54459568))
		markup.Append(StringTable.GetString(-54459519))
		markup.Append(StringTable.GetString(-54459426))
		markup.Append(StringTable.GetString(-54459889))
		markup.Append(StringTable.GetString(-54459811))
		markup.Append(StringTable.GetString(-54459758))
		markup.Append(StringTable.GetString(-54459679))
		markup.Append(StringTable.GetString(-54460132))
		markup.Append(StringTable.GetString(-54460052))
		markup.Append(StringTable.GetString(-54460004))
		markup.Append(StringTable.GetString(-54459924))
		markup.Append(StringTable.GetString(-54460378))
		markup.Append(StringTable.GetString(-54460300))
		markup.Append(StringTable.GetString(-54460350))
		markup.Append(StringTable.GetString(-54460270))
		' From here the divider switches to a different range of keys, but it still uses the same
		' separator between groups.
		markup.Append(StringTable.GetString(-54460189))
		markup.Append(StringTable.GetString(-54452432))
		markup.Append(StringTable.GetString(-54452466))
		markup.Append(StringTable.GetString(-54452386))
		markup.Append(StringTable.GetString(-54452306))
		markup.Append(StringTable.GetString(-54452225))
		markup.Append(StringTable.GetString(-54452275))
		markup.Append(StringTable.GetString(-54452705))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54452619))
		markup.Append(StringTable.GetString(-54452547))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54452580))
		markup.Append(StringTable.GetString(-54452501))
		markup.Append(StringTable.GetString(-54452935))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54452976))
		markup.Append(StringTable.GetString(-54452884))
		markup.Append(StringTable.GetString(-54452805))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54452843))
		markup.Append(StringTable.GetString(-54452768))
		markup.Append(StringTable.GetString(-54453200))
		markup.Append(StringTable.GetString(-54458108))
		markup.Append(StringTable.GetString(-54453228))
		markup.Append(StringTable.GetString(-54453149))
		markup.Append(StringTable.GetString(-54453069))
		markup.Append(StringTable.GetString(-54453111))
		markup.Append(StringTable.GetString(-54453014))
		markup.Append(StringTable.GetString(-54458108))
		' The only literal brace in the divider, and it comes last, so anything appended after it
		' by a caller follows the closed divider.
		markup.Append("}"c)

		' Returns text through ToString, unlike BuildServiceLine.
		Return markup.ToString

	End Function

	''' <summary>
	''' Builds a block with no parameters. After an opening run, it repeats one template several
	''' times: a shared fragment, per-entry fragments, and closing fragments at fixed positions,
	''' ending with a literal brace. Only the per-entry fragment keys change from one repetition to
	''' the next.
	''' </summary>
	Private Function BuildContactRow()

		Dim markup As New StringBuilder(StringTable.GetString(-54453051))
		markup.Append(StringTable.GetString(-54453456))
		markup.Append(StringTable.GetString(-54453487))
		markup.Append(StringTable.GetString(-54453381))
		markup.Append(StringTable.GetString(-54453404))
		markup.Append(StringTable.GetString(-54453426))
		markup.Append(StringTable.GetString(-54453334))
		markup.Append(StringTable.GetString(-54453355))
		markup.Append(StringTable.GetString(-54453250))
		' This key is shared with BuildServiceLine.
		markup.Append(StringTable.GetString(-54446697))
		markup.Append(StringTable.GetString(-54453274))
		markup.Append(StringTable.GetString(-54453728))
		markup.Append(StringTable.GetString(-54453760))
		markup.Append(StringTable.GetString(-54453653))
		markup.Append(StringTable.GetString(-54453684))
		markup.Append(StringTable.GetString(-54453600))
		markup.Append(StringTable.GetString(-54453543))
		markup.Append(StringTable.GetString(-54454012))
		markup.Append(StringTable.GetString(-54453826))
		markup.Append(StringTable.GetString(-54453771))
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54454272))
		markup.Append(StringTable.GetString(-54454171))
		markup.Append(StringTable.GetString(-54454199))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54454071))
		markup.Append(StringTable.GetString(-54454481))
		markup.Append(StringTable.GetString(-54454525))
		markup.Append(StringTable.GetString(-54454425))
		markup.Append(StringTable.GetString(-54454341))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append(StringTable.GetString(-54454668))
		markup.Append(StringTable.GetString(-54454682))
		markup.Append(StringTable.GetString(-54454533))
		markup.Append(StringTable.GetString(-54455012))
		' The first literal brace in this method; from here on, groups and braces alternate as
		' they do in the banner.
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54454863))
		markup.Append(StringTable.GetString(-54454877))
		markup.Append(StringTable.GetString(-54454891))
		markup.Append(StringTable.GetString(-54454906))
		markup.Append(StringTable.GetString(-54454805))
		markup.Append(StringTable.GetString(-54454818))
		markup.Append(StringTable.GetString(-54453250))
		markup.Append(StringTable.GetString(-54454841))
		markup.Append(StringTable.GetString(-54455272))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54454891))
		markup.Append(StringTable.GetString(-54455172))
		markup.Append(StringTable.GetString(-54455200))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54455226))
		markup.Append(StringTable.GetString(-54455135))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54454863))
		markup.Append(StringTable.GetString(-54455160))
		markup.Append(StringTable.GetString(-54453250))
		markup.Append(StringTable.GetString(-54447231))
		markup.Append(StringTable.GetString(-54455043))
		markup.Append(StringTable.GetString(-54455085))
		markup.Append(StringTable.GetString(-54455522))
		markup.Append(StringTable.GetString(-54455459))
		markup.Append(StringTable.GetString(-54455400))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54455160))
		markup.Append(StringTable.GetString(-54455321))
		markup.Append(StringTable.GetString(-54455752))
		markup.Append(StringTable.GetString(-54455796))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54454906))
		markup.Append(StringTable.GetString(-54455702))
		markup.Append(StringTable.GetString(-54455714))
		markup.Append(StringTable.GetString(-54455618))
		markup.Append(StringTable.GetString(-54455646))
		markup.Append(StringTable.GetString(-54455614))
		markup.Append(StringTable.GetString(-54455966))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54454805))
		markup.Append(StringTable.GetString(-54454818))
		markup.Append(StringTable.GetString(-54455934))
		markup.Append(StringTable.GetString(-54455714))
		markup.Append(StringTable.GetString(-54455827))
		markup.Append(StringTable.GetString(-54455854))
		markup.Append(StringTable.GetString(-54456265))
		markup.Append(StringTable.GetString(-54456311))
		markup.Append(StringTable.GetString(-54456213))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54456243))
		markup.Append(StringTable.GetString(-54456130))
		markup.Append(StringTable.GetString(-54456166))
		markup.Append(StringTable.GetString(-54456185))
		markup.Append(StringTable.GetString(-54456101))
		markup.Append(StringTable.GetString(-54399169))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399213))
		markup.Append(StringTable.GetString(-54399116))
		markup.Append(StringTable.GetString(-54399160))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399053))
		markup.Append(StringTable.GetString(-54399068))
		markup.Append(StringTable.GetString(-54399103))
		markup.Append(StringTable.GetString(-54457484))
		markup.Append(StringTable.GetString(-54398998))
		markup.Append(StringTable.GetString(-54399026))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399454))
		markup.Append(StringTable.GetString(-54399481))
		markup.Append(StringTable.GetString(-54399397))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399424))
		markup.Append(StringTable.GetString(-54399326))
		markup.Append(StringTable.GetString(-54399353))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399263))
		markup.Append(StringTable.GetString(-54399277))
		markup.Append(StringTable.GetString(-54399685))
		markup.Append(StringTable.GetString(-54457484))
		markup.Append(StringTable.GetString(-54398998))
		markup.Append(StringTable.GetString(-54399026))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399708))
		markup.Append(StringTable.GetString(-54445673))
		markup.Append(StringTable.GetString(-54445588))
		markup.Append(StringTable.GetString(-54399735))
		markup.Append(StringTable.GetString(-54399629))
		markup.Append(StringTable.GetString(-54399654))
		markup.Append(StringTable.GetString(-54399566))
		markup.Append(StringTable.GetString(-54399606))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399518))
		markup.Append(StringTable.GetString(-54399550))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399955))
		markup.Append(StringTable.GetString(-54399997))
		markup.Append(StringTable.GetString(-54399898))
		markup.Append(StringTable.GetString(-54445588))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54399809))
		markup.Append(StringTable.GetString(-54399848))
		markup.Append(StringTable.GetString(-54399867))
		markup.Append(StringTable.GetString(-54399761))
		markup.Append(StringTable.GetString(-54399800))
		markup.Append(StringTable.GetString(-54400208))
		markup.Append(StringTable.GetString(-54400228))
		markup.Append("}"c)
		' Each repeated entry from here down starts with the same two shared fragments, places its
		' own fragments between the shared ones, and ends with a literal brace.
		markup.Append(StringTable.GetString(-54400138))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400163))
		markup.Append(StringTable.GetString(-54400082))
		markup.Append(StringTable.GetString(-54400125))
		markup.Append(StringTable.GetString(-54400025))
		markup.Append(StringTable.GetString(-54400484))
		markup.Append(StringTable.GetString(-54400325))
		markup.Append(StringTable.GetString(-54400267))
		markup.Append(StringTable.GetString(-54400728))
		' These shared fragments appear at the same spots in every repeated entry, so entries must
		' keep this pattern for the parts to line up.
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54400672))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54400591))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54400975))
		markup.Append(StringTable.GetString(-54400997))
		markup.Append(StringTable.GetString(-54401019))
		markup.Append(StringTable.GetString(-54399809))
		markup.Append(StringTable.GetString(-54400914))
		markup.Append(StringTable.GetString(-54400947))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400854))
		markup.Append(StringTable.GetString(-54400881))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54401019))
		markup.Append(StringTable.GetString(-54400797))
		markup.Append(StringTable.GetString(-54400817))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54401243))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400163))
		markup.Append(StringTable.GetString(-54401272))
		markup.Append(StringTable.GetString(-54401171))
		markup.Append(StringTable.GetString(-54401215))
		markup.Append(StringTable.GetString(-54401146))
		markup.Append(StringTable.GetString(-54401499))
		markup.Append(StringTable.GetString(-54401441))
		markup.Append(StringTable.GetString(-54401390))
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54401334))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54401765))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54401637))
		markup.Append(StringTable.GetString(-54401659))
		markup.Append(StringTable.GetString(-54401553))
		markup.Append(StringTable.GetString(-54399848))
		markup.Append(StringTable.GetString(-54401592))
		markup.Append(StringTable.GetString(-54401993))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54402028))
		markup.Append(StringTable.GetString(-54401943))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54401553))
		markup.Append(StringTable.GetString(-54401971))
		markup.Append(StringTable.GetString(-54401879))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54401905))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400163))
		markup.Append(StringTable.GetString(-54401805))
		markup.Append(StringTable.GetString(-54401836))
		markup.Append(StringTable.GetString(-54402264))
		markup.Append(StringTable.GetString(-54402207))
		markup.Append(StringTable.GetString(-54402164))
		markup.Append(StringTable.GetString(-54402106))
		markup.Append(StringTable.GetString(-54402435))
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54402379))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54402430))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54402814))
		markup.Append(StringTable.GetString(-54402707))
		markup.Append(StringTable.GetString(-54402732))
		markup.Append(StringTable.GetString(-54399867))
		markup.Append(StringTable.GetString(-54402626))
		markup.Append(StringTable.GetString(-54402662))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54402568))
		markup.Append(StringTable.GetString(-54402595))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54402732))
		markup.Append(StringTable.GetString(-54403023))
		markup.Append(StringTable.GetString(-54403046))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54402960))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400163))
		markup.Append(StringTable.GetString(-54402969))
		markup.Append(StringTable.GetString(-54402888))
		markup.Append(StringTable.GetString(-54402916))
		markup.Append(StringTable.GetString(-54402859))
		markup.Append(StringTable.GetString(-54395024))
		markup.Append(StringTable.GetString(-54394966))
		markup.Append(StringTable.GetString(-54394911))
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54395367))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54395274))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54395146))
		markup.Append(StringTable.GetString(-54395184))
		markup.Append(StringTable.GetString(-54395590))
		markup.Append(StringTable.GetString(-54399761))
		markup.Append(StringTable.GetString(-54395609))
		markup.Append(StringTable.GetString(-54395646))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54395549))
		markup.Append(StringTable.GetString(-54395580))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54395590))
		markup.Append(StringTable.GetString(-54395496))
		markup.Append(StringTable.GetString(-54395516))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54395430))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400163))
		markup.Append(StringTable.GetString(-54395444))
		markup.Append(StringTable.GetString(-54395871))
		markup.Append(StringTable.GetString(-54395899))
		markup.Append(StringTable.GetString(-54395718))
		markup.Append(StringTable.GetString(-54395687))
		markup.Append(StringTable.GetString(-54396141))
		markup.Append(StringTable.GetString(-54396074))
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54396018))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54395937))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54396321))
		markup.Append(StringTable.GetString(-54396348))
		markup.Append(StringTable.GetString(-54396243))
		markup.Append(StringTable.GetString(-54399800))
		markup.Append(StringTable.GetString(-54396267))
		markup.Append(StringTable.GetString(-54396161))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54396197))
		markup.Append(StringTable.GetString(-54396612))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54396243))
		markup.Append(StringTable.GetString(-54396656))
		markup.Append(StringTable.GetString(-54396549))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54396591))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54400163))
		markup.Append(StringTable.GetString(-54396604))
		markup.Append(StringTable.GetString(-54396519))
		markup.Append(StringTable.GetString(-54396419))
		markup.Append(StringTable.GetString(-54396878))
		markup.Append(StringTable.GetString(-54396847))
		markup.Append(StringTable.GetString(-54396789))
		markup.Append(StringTable.GetString(-54396722))
		markup.Append(StringTable.GetString(-54454227))
		markup.Append(StringTable.GetString(-54397178))
		markup.Append(StringTable.GetString(-54454106))
		markup.Append(StringTable.GetString(-54397097))
		markup.Append(StringTable.GetString(-54454725))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54396969))
		markup.Append(StringTable.GetString(-54397391))
		markup.Append(StringTable.GetString(-54397413))
		markup.Append(StringTable.GetString(-54397436))
		markup.Append(StringTable.GetString(-54397343))
		markup.Append(StringTable.GetString(-54397364))
		markup.Append(StringTable.GetString(-54447053))
		markup.Append(StringTable.GetString(-54397267))
		markup.Append(StringTable.GetString(-54397298))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54397413))
		markup.Append(StringTable.GetString(-54400208))
		markup.Append(StringTable.GetString(-54397214))
		markup.Append("}"c)
		' The method ends with a run of short groups, each closed by a literal brace, after the
		' last repeated entry.
		markup.Append(StringTable.GetString(-54397640))
		markup.Append(StringTable.GetString(-54397654))
		markup.Append(StringTable.GetString(-54397683))
		markup.Append(StringTable.GetString(-54397578))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54397612))
		markup.Append(StringTable.GetString(-54397528))
		markup.Append(StringTable.GetString(-54446238))
		markup.Append(StringTable.GetString(-54397443))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54397458))
		markup.Append(StringTable.GetString(-54397494))
		markup.Append(StringTable.GetString(-54397913))
		markup.Append(StringTable.GetString(-54397952))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54397842))
		markup.Append(StringTable.GetString(-54397878))
		markup.Append(StringTable.GetString(-54397683))
		markup.Append(StringTable.GetString(-54397578))
		markup.Append("}"c)
		markup.Append(StringTable.GetString(-54397785))
		markup.Append(StringTable.GetString(-54397824))
		markup.Append(StringTable.GetString(-54397734))
		markup.Append(StringTable.GetString(-54397753))
		markup.Append("}"c)

		Return markup.ToString

	End Function

	''' <summary>
	''' Has no As clause, so it returns an Object holding a String. It starts with the same three
	''' fragments that end BuildHtmlMessage and then adds its own final fragment, so the two
	''' closings differ only in that last piece.
	''' </summary>
	Friend Function BuildSignature()
		Dim markup As StringBuilder = New StringBuilder(StringTable.GetString(-54438507))
		markup.Append(StringTable.GetString(-54438826))
		markup.Append(StringTable.GetString(-54392556))
		markup.Append(StringTable.GetString(-54398171))
		Return markup.ToString
	End Function

	''' <summary>
	''' Builds a short body for a named tool. toolName picks the product and support names, and the
	''' tool name, details and message are inserted as plain text between fixed fragments.
	''' </summary>
	Friend Function BuildTemplateBody(message As String, details As String, toolName As String) As String

		Dim markup As StringBuilder = New StringBuilder

		Dim productName As String = Nothing
		Dim supportName As String = Nothing

		Dim tool As String = toolName

		' Compares toolName with two StringTable values in order and takes the first match. Any
		' other value, including Nothing, matches neither case.
		Select Case tool

			Case StringTable.GetString(-54398200)
				productName = StringTable.GetString(-54398094)
				supportName = StringTable.GetString(-54398111)

			' Both cases set the same supportName fragment; only productName depends on which tool
			' matched.
			Case StringTable.GetString(-54398202)
				productName = StringTable.GetString(-54398117)
				supportName = StringTable.GetString(-54398111)

		End Select

		' If toolName matched neither case, productName and supportName are still Nothing, and the
		' & operator inserts them as empty text, so the body is still built with blank names
		' instead of failing.
		markup.Append(StringTable.GetString(-54398122) & toolName & StringTable.GetString(-54398048))
		markup.Append(StringTable.GetString(-54392535))
		markup.Append(StringTable.GetString(-54398455))
		' productName is inserted twice and supportName once. Example: a matched tool places its
		' product text in both slots around the middle fragment.
		markup.Append(StringTable.GetString(-54398278) & productName & StringTable.GetString(-54398308) & productName & StringTable.GetString(-54398919) & supportName & StringTable.GetString(-54398956))
		' details is placed before message, not after, in the output.
		markup.Append(StringTable.GetString(-54398962) & details & StringTable.GetString(-54398730) & message & StringTable.GetString(-54398751))
		markup.Append(StringTable.GetString(-54438507))
		markup.Append(StringTable.GetString(-54398758))


		Return markup.ToString

	End Function

	''' <summary>
	''' Sends a plain mail from one sender to the given recipients. The sender is also used as
	''' reply-to, there are no cc, bcc or attachments, and the call does not wait for the result.
	''' Returns True when DispatchEmail returns without throwing, and False when it throws.
	''' </summary>
	Friend Function SendEmail(senderName As String, senderAddress As String, recipients As List(Of String), databaseSource As Integer) As Boolean

		Dim result As Boolean = False

		' The database name and log table are fixed StringTable values on this path, not caller
		' input.
		Dim databaseName As String = StringTable.GetString(-54398778)
		Dim logTable As String = StringTable.GetString(-54407383)

		' Empty lists are passed instead of Nothing, so EmailDispatch receives list objects it can
		' enumerate.
		Dim ccList As New List(Of String)
		Dim bccList As New List(Of String)


		Try

			' The caller's senderName and senderAddress are passed twice, as sender and as
			' reply-to. DispatchEmail may replace only its own sender copy with a local setting,
			' so with a caller address a@x and a local setting b@y, the mail goes from b@y with
			' reply-to a@x.
			DispatchEmail(senderName, senderAddress, recipients, senderName, senderAddress, ccList, bccList, databaseName, logTable, String.Empty, databaseSource,
				  False, Nothing, False, StringTable.GetString(-54407349))

			' DispatchEmail's Boolean return value is discarded here, so True means only that no
			' exception reached this point, not that Send reported success.
			result = True

		Catch ex As Exception
			' Logs at error level with a fixed prefix followed by the exception message. 34001, 34
			' and 0 are passed through to EventLogWriter unchanged.
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54407355) & ex.Message, 34001, 34, 0)
			' After logging, calls Settings.updateSettings with Nothing; the function then returns
			' False, because result was not changed.
			AdvantageCommonCode.Settings.updateSettings(Nothing)
		End Try

		Return result

	End Function

	''' <summary>
	''' Has no Try block, so failures in building the request, sending it or parsing the reply
	''' propagate to the caller. The same JsonSettings.DefaultOptions are used to serialize the
	''' request and to parse the response.
	''' </summary>
	Friend Function SendPostmarkEmail(email As PostmarkEmailTO) As SendPostmarkEmailResponse

		' The message type is a fixed StringTable value, so every call through this function sends
		' the same type.
		Return JsonConvert.DeserializeObject(Of SendPostmarkEmailResponse)(HttpRequester.SendRequest(BuildPostmarkRequest(StringTable.GetString(-54407283), email)), JsonSettings.DefaultOptions)

	End Function

	''' <summary>
	''' Wraps the caller's email in a request object. version comes from that object's constructor
	''' (1), licenceId is read from the current licence on every call, and companyId is always 0.
	''' </summary>
	Private Function BuildPostmarkRequest(messageType As String, email As PostmarkEmailTO) As String

		Return JsonConvert.SerializeObject(New SendPostmarkEmailWebRequest() With {
																				.messageType = messageType,
																				.licenceId = AdvantageCommonCode.Licencing.Licence.getLicence().id,
																				.companyId = 0,
																				.theEmail = email}, JsonSettings.DefaultOptions)

	End Function

	''' <summary>
	''' Picks the sender address, reads the connection and source settings, builds one EmailDispatch
	''' and returns the result of its Send. The Boolean tells whether Send succeeded only as far as
	''' Send reports it; waitForResult is passed through to Send.
	''' </summary>
	Friend Function DispatchEmail(senderName As String, senderAddress As String, recipients As List(Of String), replyName As String, replyAddress As String, ccList As List(Of String), bccList As List(Of String),
					 databaseName As String, logTable As String, attachmentPath As String, databaseSource As Integer, waitForResult As Boolean, attachments As List(Of String),
					 includeAttachments As Boolean, sourceName As String) As Boolean
		'If local machine setting is set use that otherwise use set email address from the hub 
		Dim localAddress As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436560))

		' In VB string comparison, Nothing equals String.Empty, so a missing setting and an empty
		' one both keep the caller's address. Any non-empty value replaces it, even if it is only
		' spaces.
		If localAddress <> String.Empty Then
			senderAddress = localAddress
		End If

		' Settings are read again on every call, so a changed machine setting takes effect on the
		' next send. The arguments are positional and must match the constructor order exactly:
		' server, sourceName, password, port, SSL flag, sourceApp, sourceConnection,
		' sourceSetting, then the two offsets.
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

		' Send receives databaseSource and waitForResult only; everything else was fixed at
		' construction.
		Return dispatch.Send(databaseSource, waitForResult)

	End Function

	''' <summary>
	''' Marked Serializable. The attribute tells build tools to keep every member name exactly as
	''' declared, which matters because the JSON field names come from the property names; renaming
	''' a property here changes the wire format.
	''' </summary>
	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class PostmarkAttachment

		''' <summary>
		''' A public parameterless constructor, so the JSON deserializer can create an instance
		''' before setting the properties.
		''' </summary>
		Public Sub New()
		End Sub

		Public Property name As String

		Public Property contentType As String

		''' <summary>
		''' content is held as a String, so any binary attachment must be turned into text by
		''' whoever fills this in.
		''' </summary>
		Public Property content As String

	End Class

	''' <summary>
	''' Same attribute and naming rule as PostmarkAttachment; the lower-case property names appear
	''' as they are in the serialized request.
	''' </summary>
	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class PostmarkEmailTO

		Public Sub New()
		End Sub

		Public Property fromName As String

		Public Property fromEmailAddress As String

		''' <summary>
		''' One String rather than a list, so the caller must put all recipients into a single
		''' value.
		''' </summary>
		Public Property toEmailAddressList As String

		Public Property subject As String

		Public Property html As String

		''' <summary>
		''' Serialized as a nested array of PostmarkAttachment objects; Nothing leaves the list
		''' empty or null in the JSON, depending on the shared JsonSettings.
		''' </summary>
		Public Property attachments As List(Of Email.PostmarkAttachment)

		Public Property sourceApp As String

	End Class

	''' <summary>
	''' The reply shape from SendPostmarkEmail; its properties are filled from the response JSON by
	''' name.
	''' </summary>
	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class SendPostmarkEmailResponse

		Public Sub New()
		End Sub

		''' <summary>
		''' Defaults to False when the reply has no success field, because Boolean properties start
		''' as False.
		''' </summary>
		Public Property success As Boolean

		Public Property message As String

	End Class

	''' <summary>
	''' The outer request that BuildPostmarkRequest serializes, with the email nested in theEmail.
	''' </summary>
	<Serializable>
	<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
	Public Class SendPostmarkEmailWebRequest

		''' <summary>
		''' version starts at 1 for every new request. A deserialized instance would take the JSON
		''' value instead, because property setters run after this constructor.
		''' </summary>
		Public Sub New()
			version = 1
		End Sub

		Public Property version As Integer

		Public Property messageType As String

		''' <summary>
		''' Filled from the current licence's id at the time the request is built.
		''' </summary>
		Public Property licenceId As Integer

		''' <summary>
		''' BuildPostmarkRequest always sets this to 0.
		''' </summary>
		Public Property companyId As Integer

		Public Property theEmail As Email.PostmarkEmailTO

	End Class

End Module
