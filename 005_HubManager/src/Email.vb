Imports System.Web.Mail
Imports System.Threading
Imports System.ComponentModel
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Builds HTML message bodies from ResourceStrings fragments looked up by numeric id. It sends
''' them either through EmailSendJob with the configured mail settings or through the relay web
''' service. Many ids are reused across methods, so changing the text behind one id changes
''' every place that appends it.
''' </summary>
Friend Module Email

    ''' <summary>
    ''' Full message body: BuildMessage with both head and images, then the fixed body fragments
    ''' around detailText. Fragment -96005842 is appended twice. The run -96005842, -96006063,
    ''' -96006051 near the end uses the same ids that GetFooterText starts with, so editing the
    ''' text behind them changes both.
    ''' </summary>
    Friend Function BuildMessageBody(ByVal detailText As String, ByVal headerName As String) As String
        ' A new StringBuilder is made on each call, so nothing carries over from one body to the
        ' next. The result is plain concatenation: BuildMessage's text first, then each fragment
        ' in the order written, with no separators added between them. GetString is called again
        ' for every fragment on every call, so the body follows whatever the resources return at
        ' that moment.
        Dim builder As New StringBuilder
        ' Both flags are fixed at True here, so every full body carries the head block, the three
        ' logos and the name section. headerName is passed through unchanged and is the only input
        ' that alters BuildMessage's part of the result on this path.
        builder.Append(BuildMessage(True, True, headerName))
        ' These three fragments follow directly on BuildMessage's last fragment, which is
        ' -95998930 because includeHead is True here. Editing the text on either side of this join
        ' changes that point in every full body.
        builder.Append(ResourceStrings.GetString(-96004371))
        builder.Append(ResourceStrings.GetString(-96005772))
        builder.Append(ResourceStrings.GetString(-96005761))
        ' detailText is placed between these two fragments with no encoding here. It must
        ' already be in the form it should take in the HTML.
        builder.Append(ResourceStrings.GetString(-96005824) + detailText + ResourceStrings.GetString(-96005854))
        ' Besides the two copies in this method and the one that opens GetFooterText, -96005842
        ' also comes just before the last fragment of BuildNotificationBody. Its text is therefore
        ' shared by three different outputs.
        builder.Append(ResourceStrings.GetString(-96005842))
        builder.Append(ResourceStrings.GetString(-96005862))
        ' -96005862 and -96005650 sit between the two copies of -96005842 and appear in no other
        ' method of this module, so editing them affects only full bodies.
        builder.Append(ResourceStrings.GetString(-96005650))
        builder.Append(ResourceStrings.GetString(-96005842))
        builder.Append(ResourceStrings.GetString(-96006063))
        builder.Append(ResourceStrings.GetString(-96006051))
        ' -96006068 is the last fragment of every full body and appears nowhere else in this
        ' module.
        builder.Append(ResourceStrings.GetString(-96006068))
        Return builder.ToString
    End Function

    ''' <summary>
    ''' includeHead adds one block before the shared fragments and another after the logos.
    ''' includeImages appends the three logo fragments after the body style text and picks which
    ''' of two openings wraps the header name. headerName is used only when includeHead is True.
    ''' </summary>
    Friend Function BuildMessage(ByVal includeHead As Boolean, ByVal includeImages As Boolean, ByVal headerName As String) As String
        ' Output order is fixed: the optional head block, the shared run, the body style text, the
        ' optional logos, -95998655, then the optional name section. The flags only add or leave
        ' out pieces and never reorder what remains. Example: includeHead False and includeImages
        ' True gives the shared run, the style text, the three logos and -95998655, with nothing
        ' after it.
        Dim builder As New StringBuilder
        If includeHead Then
            ' These four ids appear only in this head block, so they are present exactly when
            ' includeHead is True. BuildMessageBody always passes True, so every full body
            ' contains them.
            builder.Append(ResourceStrings.GetString(-96006086))
            builder.Append(ResourceStrings.GetString(-96005938))
            builder.Append(ResourceStrings.GetString(-96006016))
            builder.Append(ResourceStrings.GetString(-96003437))
        End If
        ' The shared run is appended whatever the flags are. Some ids repeat inside it: -96005145
        ' and -96005584 appear twice each, and so does -96005378. -96005378 is also the fragment
        ' that ends every group in getHTMLBodyCSS. Editing the text behind it therefore changes
        ' this run and every style group at once.
        builder.Append(ResourceStrings.GetString(-96006003))
        builder.Append(ResourceStrings.GetString(-96005319))
        builder.Append(ResourceStrings.GetString(-96005132))
        builder.Append(ResourceStrings.GetString(-96005145))
        builder.Append(ResourceStrings.GetString(-96005159))
        builder.Append(ResourceStrings.GetString(-96005193))
        builder.Append(ResourceStrings.GetString(-96005145))
        builder.Append(ResourceStrings.GetString(-96005217))
        builder.Append(ResourceStrings.GetString(-96005508))
        builder.Append(ResourceStrings.GetString(-96005564))
        builder.Append(ResourceStrings.GetString(-96005584))
        builder.Append(ResourceStrings.GetString(-96005575))
        builder.Append(ResourceStrings.GetString(-96005622))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-96005401))
        builder.Append(ResourceStrings.GetString(-96005584))
        builder.Append(ResourceStrings.GetString(-96005423))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-96005434))
        builder.Append(ResourceStrings.GetString(-96005486))
        ' -95998597 is appended only here and is always followed directly by the output of
        ' getHTMLBodyCSS.
        builder.Append(ResourceStrings.GetString(-95998597))
        ' getHTMLBodyCSS builds its whole text again on each call. Nothing in this method keeps a
        ' copy, so every message repeats the full run of lookups.
        builder.Append(getHTMLBodyCSS())
        ' The logos must stay between getHTMLBodyCSS and fragment -95998655. When
        ' includeImages is False, nothing is appended in their place.
        If includeImages Then
            ' The three logo methods are appended in this fixed order. getLogo and getAVS2Logo
            ' return a String typed as Object, and getHubManagerLogo returns a StringBuilder.
            ' Append(Object) turns each into its text, so the differing return types do not change
            ' the output.
            builder.Append(getLogo())
            builder.Append(getHubManagerLogo())
            builder.Append(getAVS2Logo())
        End If
        ' -95998655 is appended in all four flag combinations. When includeHead is False, it is
        ' the final fragment of the result.
        builder.Append(ResourceStrings.GetString(-95998655))
        If includeHead Then
            ' -95998668 is appended only when includeHead is True and always comes before the name
            ' section.
            builder.Append(ResourceStrings.GetString(-95998668))
            ' Starting at String.Empty means a Nothing headerName leaves nothing between the
            ' opening and closing fragments below.
            Dim nameBlock As String = String.Empty
            ' Only Nothing leaves the name wrapper out. An empty string still produces the two
            ' wrapper fragments with nothing between them.
            If headerName IsNot Nothing Then
                ' headerName is inserted as given, with no encoding. Example: headerName "North"
                ' gives the text of -95998685, then North, then the text of -96007406. That whole
                ' string becomes nameBlock.
                nameBlock = ResourceStrings.GetString(-95998685) + headerName + ResourceStrings.GetString(-96007406)
            End If
            ' Both branches close with the same fragment, -95998513, and place nameBlock the
            ' same way. Only the opening fragment depends on includeImages.
            If includeImages Then
                builder.Append(ResourceStrings.GetString(-95998701) + nameBlock + ResourceStrings.GetString(-95998513))
            Else
                builder.Append(ResourceStrings.GetString(-95998536) + nameBlock + ResourceStrings.GetString(-95998513))
            End If
            ' -95998867 follows the name section whichever opening fragment was used.
            builder.Append(ResourceStrings.GetString(-95998867))
            ' This is the same fragment id BuildMessageBody appends right after BuildMessage
            ' returns. With includeHead True, it therefore appears twice in a row in a full
            ' message body.
            builder.Append(ResourceStrings.GetString(-96005772))
            ' -95998930 is the final fragment of the head section, so it is the last thing
            ' BuildMessage returns whenever includeHead is True.
            builder.Append(ResourceStrings.GetString(-95998930))
        End If
        ' Example: BuildMessage(False, False, anything) returns only the shared run, the body
        ' style text and -95998655, and headerName is never read.
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Each group of the body style text ends with the shared fragment -96005378. In the first
    ''' groups a line feed follows that fragment, and from the group ending with the second
    ''' -96000332 on, the groups are joined without one. The runs -96000140, -96000190,
    ''' -96000240 and -96000490, -96000283, -96000332 each appear in two groups, so editing the
    ''' text behind them changes both groups.
    ''' </summary>
    Private Function getHTMLBodyCSS() As String
        ' Passing the first fragment to the constructor gives the same text as appending it to an
        ' empty builder. The method takes no input, so for the same resources every call returns
        ' the same text.
        Dim builder As New StringBuilder(ResourceStrings.GetString(-95998750))
        builder.Append(ResourceStrings.GetString(-95998767))
        builder.Append(ResourceStrings.GetString(-95998773))
        builder.Append(ResourceStrings.GetString(-95998829))
        builder.Append(ResourceStrings.GetString(-95998089))
        builder.Append(ResourceStrings.GetString(-96005378))
        ' vbLf is the single line-feed character, not vbCrLf, so the groups that are separated are
        ' split by LF alone.
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95998125))
        builder.Append(ResourceStrings.GetString(-95998141))
        builder.Append(ResourceStrings.GetString(-95998151))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95998185))
        builder.Append(ResourceStrings.GetString(-95998199))
        builder.Append(ResourceStrings.GetString(-95997956))
        builder.Append(ResourceStrings.GetString(-95997997))
        ' -95998001 appears in this group and again as the last fragment before -96005378 in the
        ' next group, so one edit to its text changes both groups.
        builder.Append(ResourceStrings.GetString(-95998001))
        builder.Append(ResourceStrings.GetString(-95998038))
        builder.Append(ResourceStrings.GetString(-95998072))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95998384))
        builder.Append(ResourceStrings.GetString(-95998397))
        builder.Append(ResourceStrings.GetString(-95998001))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95998401))
        builder.Append(ResourceStrings.GetString(-95998440))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95998215))
        builder.Append(ResourceStrings.GetString(-95998262))
        builder.Append(ResourceStrings.GetString(-95998309))
        builder.Append(ResourceStrings.GetString(-95999635))
        builder.Append(ResourceStrings.GetString(-95999681))
        builder.Append(ResourceStrings.GetString(-95999502))
        ' -95999546 is the last fragment before -96005378 here, and it holds the same place in a
        ' later group. Its text is shared by both.
        builder.Append(ResourceStrings.GetString(-95999546))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95999554))
        builder.Append(ResourceStrings.GetString(-95999588))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95999900))
        builder.Append(ResourceStrings.GetString(-95999909))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95999937))
        builder.Append(ResourceStrings.GetString(-95999973))
        builder.Append(ResourceStrings.GetString(-95999752))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95999789))
        builder.Append(ResourceStrings.GetString(-95999796))
        builder.Append(ResourceStrings.GetString(-95999856))
        builder.Append(ResourceStrings.GetString(-95999116))
        builder.Append(ResourceStrings.GetString(-95999143))
        builder.Append(ResourceStrings.GetString(-95999182))
        builder.Append(ResourceStrings.GetString(-95999209))
        builder.Append(ResourceStrings.GetString(-95998980))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95999039))
        builder.Append(ResourceStrings.GetString(-95999044))
        builder.Append(ResourceStrings.GetString(-95999080))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95999391))
        builder.Append(ResourceStrings.GetString(-95999429))
        builder.Append(ResourceStrings.GetString(-95999243))
        builder.Append(ResourceStrings.GetString(-95999281))
        builder.Append(ResourceStrings.GetString(-95999350))
        builder.Append(ResourceStrings.GetString(-96000699))
        builder.Append(ResourceStrings.GetString(-96000768))
        builder.Append(ResourceStrings.GetString(-96000548))
        builder.Append(ResourceStrings.GetString(-96000616))
        builder.Append(ResourceStrings.GetString(-95999546))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-96000939))
        builder.Append(ResourceStrings.GetString(-96000993))
        builder.Append(ResourceStrings.GetString(-96000823))
        builder.Append(ResourceStrings.GetString(-96000140))
        builder.Append(ResourceStrings.GetString(-96000190))
        builder.Append(ResourceStrings.GetString(-96000240))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-96000006))
        builder.Append(ResourceStrings.GetString(-96000093))
        builder.Append(ResourceStrings.GetString(-96000404))
        builder.Append(ResourceStrings.GetString(-96000490))
        builder.Append(ResourceStrings.GetString(-96000283))
        builder.Append(ResourceStrings.GetString(-96000332))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-96000353))
        builder.Append(ResourceStrings.GetString(-96001721))
        builder.Append(ResourceStrings.GetString(-96001777))
        builder.Append(ResourceStrings.GetString(-96001609))
        builder.Append(ResourceStrings.GetString(-96001921))
        builder.Append(ResourceStrings.GetString(-96002008))
        builder.Append(ResourceStrings.GetString(-96001799))
        builder.Append(ResourceStrings.GetString(-96001846))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-96001897))
        builder.Append(ResourceStrings.GetString(-96001186))
        builder.Append(ResourceStrings.GetString(-96001275))
        builder.Append(ResourceStrings.GetString(-96001076))
        builder.Append(ResourceStrings.GetString(-96001421))
        builder.Append(ResourceStrings.GetString(-96001477))
        builder.Append(ResourceStrings.GetString(-96001523))
        builder.Append(ResourceStrings.GetString(-96001313))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-96001363))
        builder.Append(ResourceStrings.GetString(-95994532))
        builder.Append(ResourceStrings.GetString(-95994581))
        builder.Append(ResourceStrings.GetString(-95994374))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95994427))
        builder.Append(ResourceStrings.GetString(-95994765))
        builder.Append(ResourceStrings.GetString(-95994813))
        builder.Append(ResourceStrings.GetString(-95994861))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95994625))
        builder.Append(ResourceStrings.GetString(-95994715))
        builder.Append(ResourceStrings.GetString(-95994005))
        builder.Append(ResourceStrings.GetString(-95994094))
        builder.Append(ResourceStrings.GetString(-96000140))
        builder.Append(ResourceStrings.GetString(-96000190))
        builder.Append(ResourceStrings.GetString(-96000240))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(vbLf)
        builder.Append(ResourceStrings.GetString(-95993894))
        builder.Append(ResourceStrings.GetString(-95993953))
        builder.Append(ResourceStrings.GetString(-95994300))
        builder.Append(ResourceStrings.GetString(-95994358))
        builder.Append(ResourceStrings.GetString(-96000490))
        builder.Append(ResourceStrings.GetString(-96000283))
        builder.Append(ResourceStrings.GetString(-96000332))
        builder.Append(ResourceStrings.GetString(-96005378))
        ' From here on, each group follows -96005378 directly. Several ids repeat in this tail.
        ' -95995648, -95995486 and -95995859 appear twice each, and -95995597 ends two groups. The
        ' run -95995398, -95995437, -95995444 also appears twice, so one edit changes each copy.
        builder.Append(ResourceStrings.GetString(-95994191))
        builder.Append(ResourceStrings.GetString(-95994202))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-95994234))
        builder.Append(ResourceStrings.GetString(-95995526))
        builder.Append(ResourceStrings.GetString(-95995561))
        builder.Append(ResourceStrings.GetString(-95995597))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-95995610))
        builder.Append(ResourceStrings.GetString(-95995648))
        builder.Append(ResourceStrings.GetString(-95995398))
        builder.Append(ResourceStrings.GetString(-95995437))
        builder.Append(ResourceStrings.GetString(-95995444))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-95995648))
        builder.Append(ResourceStrings.GetString(-95995486))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-95995496))
        builder.Append(ResourceStrings.GetString(-95995790))
        builder.Append(ResourceStrings.GetString(-95995824))
        builder.Append(ResourceStrings.GetString(-95995597))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-95995827))
        builder.Append(ResourceStrings.GetString(-95995859))
        builder.Append(ResourceStrings.GetString(-95995398))
        builder.Append(ResourceStrings.GetString(-95995437))
        builder.Append(ResourceStrings.GetString(-95995444))
        builder.Append(ResourceStrings.GetString(-96005378))
        builder.Append(ResourceStrings.GetString(-95995859))
        builder.Append(ResourceStrings.GetString(-95995486))
        builder.Append(ResourceStrings.GetString(-96005378))
        ' The returned text ends with -96005378, like every group before it.
        Return builder.ToString
    End Function

    ''' <summary>
    ''' The result is typed Object and reaches StringBuilder.Append(Object) in BuildMessage,
    ''' which appends its ToString text. Closing braces come from the literal "}"c characters
    ''' here, not from the resource fragments. Adding or removing a group therefore means adding
    ''' or removing its "}" in code as well.
    ''' </summary>
    Private Function getLogo() As Object
        ' Thirteen literal braces are appended in all, and the last one ends the result. Within
        ' the method, -95995680 appears three times, while -95995681, -95995071 and -95996527
        ' appear twice each. -95996460 and -95996659 are shared with getHubManagerLogo and
        ' getAdditionalCSS, and -95996070 with getAdditionalCSS, so edits to those ids reach those
        ' methods too.
        Dim builder As New StringBuilder(ResourceStrings.GetString(-95995891))
        builder.Append(ResourceStrings.GetString(-95995680))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95995693))
        builder.Append(ResourceStrings.GetString(-95995681))
        builder.Append(ResourceStrings.GetString(-95995714))
        builder.Append(ResourceStrings.GetString(-95995753))
        builder.Append(ResourceStrings.GetString(-95995010))
        builder.Append(ResourceStrings.GetString(-95995071))
        builder.Append(ResourceStrings.GetString(-95995680))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95995085))
        builder.Append(ResourceStrings.GetString(-95994897))
        builder.Append(ResourceStrings.GetString(-95994938))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95994950))
        builder.Append(ResourceStrings.GetString(-95994992))
        builder.Append(ResourceStrings.GetString(-95995000))
        builder.Append(ResourceStrings.GetString(-95995293))
        builder.Append(ResourceStrings.GetString(-95995298))
        builder.Append(ResourceStrings.GetString(-95995337))
        builder.Append(ResourceStrings.GetString(-95995374))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95995379))
        builder.Append(ResourceStrings.GetString(-95995071))
        builder.Append(ResourceStrings.GetString(-95995680))
        builder.Append(ResourceStrings.GetString(-95995681))
        builder.Append(ResourceStrings.GetString(-95995162))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95995188))
        builder.Append(ResourceStrings.GetString(-95995208))
        builder.Append(ResourceStrings.GetString(-95995218))
        builder.Append(ResourceStrings.GetString(-95995252))
        builder.Append(ResourceStrings.GetString(-95996587))
        builder.Append(ResourceStrings.GetString(-95996598))
        builder.Append(ResourceStrings.GetString(-95996637))
        builder.Append(ResourceStrings.GetString(-95996648))
        builder.Append(ResourceStrings.GetString(-95996659))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996443))
        builder.Append(ResourceStrings.GetString(-95996460))
        builder.Append(ResourceStrings.GetString(-95996471))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996509))
        builder.Append(ResourceStrings.GetString(-95996527))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996537))
        builder.Append(ResourceStrings.GetString(-95996815))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996819))
        builder.Append(ResourceStrings.GetString(-95996837))
        builder.Append(ResourceStrings.GetString(-95996874))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996903))
        builder.Append(ResourceStrings.GetString(-95996924))
        builder.Append(ResourceStrings.GetString(-95996700))
        builder.Append(ResourceStrings.GetString(-95996733))
        builder.Append(ResourceStrings.GetString(-95996737))
        builder.Append(ResourceStrings.GetString(-95996778))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996060))
        builder.Append(ResourceStrings.GetString(-95996070))
        builder.Append(ResourceStrings.GetString(-95996082))
        builder.Append(ResourceStrings.GetString(-95996117))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996155))
        builder.Append(ResourceStrings.GetString(-95995920))
        builder.Append(ResourceStrings.GetString(-95995928))
        builder.Append(ResourceStrings.GetString(-95995957))
        builder.Append(ResourceStrings.GetString(-95996527))
        builder.Append("}"c)
        ' ToString produces a String taken from the builder at this point, and that String is what
        ' the caller receives.
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Returns the StringBuilder itself, not its text. BuildMessage passes it to
    ''' StringBuilder.Append(Object), which appends the object's ToString result, and
    ''' StringBuilder.ToString gives its content. So the text appended is the same as if the
    ''' string had been returned.
    ''' </summary>
    Private Function getHubManagerLogo() As Object
        ' Twenty-five literal braces are appended, and the last one ends the result. Within the
        ' method, -95990091 appears three times. -95997567, -95996251, -95997527, -95997015,
        ' -95997124, -95997280, -95990437, -95990493, -95990332, -95996659 and -95996460 appear
        ' twice each. -95997527 also recurs throughout getAdditionalCSS, so its text is shared by
        ' both methods.
        Dim builder As New StringBuilder(ResourceStrings.GetString(-95996000))
        builder.Append(ResourceStrings.GetString(-95996012))
        builder.Append(ResourceStrings.GetString(-95996019))
        builder.Append(ResourceStrings.GetString(-95996313))
        builder.Append(ResourceStrings.GetString(-95996350))
        builder.Append(ResourceStrings.GetString(-95996460))
        builder.Append(ResourceStrings.GetString(-95996355))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996393))
        builder.Append(ResourceStrings.GetString(-95996402))
        builder.Append(ResourceStrings.GetString(-95996182))
        builder.Append(ResourceStrings.GetString(-95996217))
        builder.Append(ResourceStrings.GetString(-95996251))
        builder.Append(ResourceStrings.GetString(-95996285))
        builder.Append(ResourceStrings.GetString(-95997598))
        builder.Append(ResourceStrings.GetString(-95997626))
        builder.Append(ResourceStrings.GetString(-95996659))
        builder.Append(ResourceStrings.GetString(-95997651))
        builder.Append(ResourceStrings.GetString(-95997683))
        builder.Append(ResourceStrings.GetString(-95997463))
        builder.Append(ResourceStrings.GetString(-95997498))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95997567))
        builder.Append(ResourceStrings.GetString(-95997831))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997886))
        builder.Append(ResourceStrings.GetString(-95997889))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997929))
        builder.Append(ResourceStrings.GetString(-95997567))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997707))
        builder.Append(ResourceStrings.GetString(-95997740))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95996251))
        builder.Append(ResourceStrings.GetString(-95997747))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997786))
        builder.Append(ResourceStrings.GetString(-95997793))
        builder.Append(ResourceStrings.GetString(-95997059))
        builder.Append(ResourceStrings.GetString(-95997092))
        builder.Append(ResourceStrings.GetString(-95997124))
        builder.Append(ResourceStrings.GetString(-95997156))
        builder.Append(ResourceStrings.GetString(-95996937))
        builder.Append(ResourceStrings.GetString(-95996970))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95997015))
        builder.Append(ResourceStrings.GetString(-95996659))
        builder.Append(ResourceStrings.GetString(-95997054))
        builder.Append(ResourceStrings.GetString(-95996460))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997320))
        builder.Append(ResourceStrings.GetString(-95997353))
        builder.Append(ResourceStrings.GetString(-95997392))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997395))
        builder.Append(ResourceStrings.GetString(-95997015))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997427))
        builder.Append(ResourceStrings.GetString(-95997202))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997124))
        builder.Append(ResourceStrings.GetString(-95997241))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997280))
        builder.Append(ResourceStrings.GetString(-95997283))
        builder.Append(ResourceStrings.GetString(-95990404))
        builder.Append(ResourceStrings.GetString(-95990437))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95990493))
        builder.Append(ResourceStrings.GetString(-95990526))
        builder.Append(ResourceStrings.GetString(-95990301))
        builder.Append(ResourceStrings.GetString(-95990332))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95997280))
        builder.Append(ResourceStrings.GetString(-95990361))
        builder.Append(ResourceStrings.GetString(-95990391))
        builder.Append(ResourceStrings.GetString(-95990676))
        builder.Append(ResourceStrings.GetString(-95990736))
        builder.Append(ResourceStrings.GetString(-95990437))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95990493))
        builder.Append(ResourceStrings.GetString(-95990764))
        builder.Append(ResourceStrings.GetString(-95990540))
        builder.Append(ResourceStrings.GetString(-95990571))
        builder.Append(ResourceStrings.GetString(-95990599))
        builder.Append(ResourceStrings.GetString(-95990626))
        builder.Append(ResourceStrings.GetString(-95989916))
        builder.Append(ResourceStrings.GetString(-95989943))
        builder.Append(ResourceStrings.GetString(-95989969))
        builder.Append(ResourceStrings.GetString(-95989770))
        builder.Append(ResourceStrings.GetString(-95989796))
        builder.Append(ResourceStrings.GetString(-95989853))
        builder.Append(ResourceStrings.GetString(-95989877))
        builder.Append(ResourceStrings.GetString(-95990192))
        builder.Append(ResourceStrings.GetString(-95990218))
        builder.Append(ResourceStrings.GetString(-95990332))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95990242))
        builder.Append(ResourceStrings.GetString(-95990023))
        builder.Append(ResourceStrings.GetString(-95990058))
        builder.Append(ResourceStrings.GetString(-95990091))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95990099))
        builder.Append(ResourceStrings.GetString(-95990091))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95990134))
        builder.Append(ResourceStrings.GetString(-95991445))
        builder.Append(ResourceStrings.GetString(-95990091))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991501))
        builder.Append(ResourceStrings.GetString(-95991531))
        builder.Append(ResourceStrings.GetString(-95991303))
        builder.Append(ResourceStrings.GetString(-95991331))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991392))
        builder.Append(ResourceStrings.GetString(-95991399))
        builder.Append(ResourceStrings.GetString(-95991690))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991723))
        builder.Append(ResourceStrings.GetString(-95991756))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991780))
        builder.Append(ResourceStrings.GetString(-95991565))
        builder.Append(ResourceStrings.GetString(-95991600))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991601))
        builder.Append(ResourceStrings.GetString(-95991636))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95990924))
        builder.Append(ResourceStrings.GetString(-95990932))
        builder.Append(ResourceStrings.GetString(-95990992))
        builder.Append(ResourceStrings.GetString(-95991023))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991027))
        builder.Append(ResourceStrings.GetString(-95990812))
        builder.Append(ResourceStrings.GetString(-95990838))
        builder.Append(ResourceStrings.GetString(-95990867))
        builder.Append("}"c)
        ' Each call creates its own builder, so the returned object is never shared between calls
        ' or messages.
        Return builder
    End Function

    ''' <summary>
    ''' Fragment -95992452 recurs between the other fragments throughout this method. Changing
    ''' its text changes every place where it joins them. The method ends with one literal "}"c.
    ''' </summary>
    Private Function getAVS2Logo() As Object
        ' -95992452 is appended fourteen times. Only two literal braces are added, one after the
        ' first three fragments and one at the very end. -95992389 and -95992419 each appear three
        ' times. A long stretch in the middle runs with no -95992452 between its fragments.
        Dim builder As New StringBuilder(ResourceStrings.GetString(-95990901))
        builder.Append(ResourceStrings.GetString(-95991195))
        builder.Append(ResourceStrings.GetString(-95991204))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95991264))
        builder.Append(ResourceStrings.GetString(-95991269))
        builder.Append(ResourceStrings.GetString(-95991059))
        builder.Append(ResourceStrings.GetString(-95991089))
        builder.Append(ResourceStrings.GetString(-95991147))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992474))
        builder.Append(ResourceStrings.GetString(-95992501))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992530))
        builder.Append(ResourceStrings.GetString(-95992329))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992360))
        builder.Append(ResourceStrings.GetString(-95992389))
        builder.Append(ResourceStrings.GetString(-95992419))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992734))
        builder.Append(ResourceStrings.GetString(-95992419))
        builder.Append(ResourceStrings.GetString(-95992759))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992816))
        builder.Append(ResourceStrings.GetString(-95992586))
        builder.Append(ResourceStrings.GetString(-95992612))
        builder.Append(ResourceStrings.GetString(-95992666))
        builder.Append(ResourceStrings.GetString(-95992389))
        builder.Append(ResourceStrings.GetString(-95992696))
        builder.Append(ResourceStrings.GetString(-95991983))
        builder.Append(ResourceStrings.GetString(-95992419))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992007))
        builder.Append(ResourceStrings.GetString(-95992050))
        builder.Append(ResourceStrings.GetString(-95991869))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95991896))
        builder.Append(ResourceStrings.GetString(-95992202))
        builder.Append(ResourceStrings.GetString(-95992389))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95992252))
        builder.Append(ResourceStrings.GetString(-95992303))
        builder.Append(ResourceStrings.GetString(-95992099))
        builder.Append(ResourceStrings.GetString(-95992150))
        builder.Append(ResourceStrings.GetString(-95993513))
        builder.Append(ResourceStrings.GetString(-95993562))
        builder.Append(ResourceStrings.GetString(-95993362))
        builder.Append(ResourceStrings.GetString(-95993412))
        builder.Append(ResourceStrings.GetString(-95993750))
        builder.Append(ResourceStrings.GetString(-95993800))
        builder.Append(ResourceStrings.GetString(-95993626))
        builder.Append(ResourceStrings.GetString(-95993677))
        builder.Append(ResourceStrings.GetString(-95992967))
        builder.Append(ResourceStrings.GetString(-95993016))
        builder.Append(ResourceStrings.GetString(-95992841))
        builder.Append(ResourceStrings.GetString(-95992890))
        builder.Append(ResourceStrings.GetString(-95993227))
        builder.Append(ResourceStrings.GetString(-95993277))
        builder.Append(ResourceStrings.GetString(-95993334))
        builder.Append(ResourceStrings.GetString(-95993129))
        builder.Append(ResourceStrings.GetString(-95993212))
        builder.Append(ResourceStrings.GetString(-95986348))
        builder.Append(ResourceStrings.GetString(-95986428))
        builder.Append(ResourceStrings.GetString(-95986220))
        builder.Append(ResourceStrings.GetString(-95986274))
        builder.Append(ResourceStrings.GetString(-95986580))
        builder.Append(ResourceStrings.GetString(-95986630))
        builder.Append(ResourceStrings.GetString(-95986678))
        builder.Append(ResourceStrings.GetString(-95986471))
        builder.Append(ResourceStrings.GetString(-95986520))
        builder.Append(ResourceStrings.GetString(-95985802))
        builder.Append(ResourceStrings.GetString(-95985850))
        builder.Append(ResourceStrings.GetString(-95985898))
        builder.Append(ResourceStrings.GetString(-95985691))
        builder.Append(ResourceStrings.GetString(-95985741))
        builder.Append(ResourceStrings.GetString(-95985787))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95986069))
        builder.Append(ResourceStrings.GetString(-95986141))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95986172))
        builder.Append(ResourceStrings.GetString(-95985967))
        builder.Append(ResourceStrings.GetString(-95985985))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95986040))
        builder.Append(ResourceStrings.GetString(-95987372))
        builder.Append(ResourceStrings.GetString(-95987423))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95987445))
        builder.Append(ResourceStrings.GetString(-95987240))
        builder.Append(ResourceStrings.GetString(-95987288))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append(ResourceStrings.GetString(-95987316))
        builder.Append(ResourceStrings.GetString(-95987623))
        builder.Append(ResourceStrings.GetString(-95987671))
        builder.Append(ResourceStrings.GetString(-95987697))
        builder.Append(ResourceStrings.GetString(-95987502))
        builder.Append(ResourceStrings.GetString(-95992452))
        builder.Append("}"c)
        ' Unlike getHubManagerLogo, this method converts to String before returning, although the
        ' declared type is still Object.
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Built the same way as the logo methods: fragments are looked up by id, literal "}"c
    ''' characters are appended between groups, and the text is returned as a String typed as
    ''' Object. It takes no input, so the result depends only on the resource text. Several ids are
    ''' shared with other builders. -95997683 and -95996937 also appear in getHubManagerLogo, and
    ''' -95996659 and -95996460 appear in both logo methods.
    ''' </summary>
    Private Function getAdditionalCSS() As Object
        Dim builder As New StringBuilder(ResourceStrings.GetString(-95987525))
        builder.Append(ResourceStrings.GetString(-95987544))
        builder.Append(ResourceStrings.GetString(-95987577))
        builder.Append(ResourceStrings.GetString(-95986847))
        builder.Append(ResourceStrings.GetString(-95986852))
        builder.Append(ResourceStrings.GetString(-95986890))
        builder.Append(ResourceStrings.GetString(-95986926))
        builder.Append(ResourceStrings.GetString(-95986933))
        builder.Append(ResourceStrings.GetString(-95986714))
        builder.Append(ResourceStrings.GetString(-95997683))
        builder.Append(ResourceStrings.GetString(-95986722))
        builder.Append(ResourceStrings.GetString(-95986792))
        builder.Append(ResourceStrings.GetString(-95987080))
        builder.Append(ResourceStrings.GetString(-95987119))
        builder.Append(ResourceStrings.GetString(-95987148))
        builder.Append(ResourceStrings.GetString(-95987176))
        builder.Append(ResourceStrings.GetString(-95986977))
        builder.Append(ResourceStrings.GetString(-95988356))
        builder.Append(ResourceStrings.GetString(-95988442))
        builder.Append(ResourceStrings.GetString(-95988245))
        ' -95988333, -95988706 and -95987807 first appear here in this order. The same three recur
        ' in the same order in six later blocks, so their text is shared by all of them.
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95988616))
        builder.Append(ResourceStrings.GetString(-95988645))
        builder.Append(ResourceStrings.GetString(-95988657))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95988529))
        builder.Append(ResourceStrings.GetString(-95988587))
        builder.Append(ResourceStrings.GetString(-95987847))
        builder.Append(ResourceStrings.GetString(-95987875))
        builder.Append(ResourceStrings.GetString(-95987935))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append(ResourceStrings.GetString(-95988116))
        builder.Append(ResourceStrings.GetString(-95988130))
        builder.Append(ResourceStrings.GetString(-95987999))
        builder.Append(ResourceStrings.GetString(-95988092))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989465))
        builder.Append(ResourceStrings.GetString(-95989479))
        builder.Append(ResourceStrings.GetString(-95989493))
        builder.Append(ResourceStrings.GetString(-95989250))
        builder.Append(ResourceStrings.GetString(-95989295))
        builder.Append(ResourceStrings.GetString(-95989306))
        builder.Append(ResourceStrings.GetString(-95986714))
        builder.Append(ResourceStrings.GetString(-95989315))
        builder.Append(ResourceStrings.GetString(-95989376))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989493))
        builder.Append(ResourceStrings.GetString(-95989660))
        builder.Append(ResourceStrings.GetString(-95989672))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989698))
        builder.Append(ResourceStrings.GetString(-95989737))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989465))
        builder.Append(ResourceStrings.GetString(-95989520))
        builder.Append(ResourceStrings.GetString(-95986714))
        builder.Append(ResourceStrings.GetString(-95996937))
        builder.Append(ResourceStrings.GetString(-95989533))
        builder.Append(ResourceStrings.GetString(-95989559))
        builder.Append(ResourceStrings.GetString(-95989626))
        builder.Append(ResourceStrings.GetString(-95988925))
        builder.Append(ResourceStrings.GetString(-95988992))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989520))
        builder.Append(ResourceStrings.GetString(-95988771))
        builder.Append(ResourceStrings.GetString(-95988832))
        builder.Append(ResourceStrings.GetString(-95989132))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989250))
        builder.Append(ResourceStrings.GetString(-95989166))
        builder.Append(ResourceStrings.GetString(-95989178))
        builder.Append(ResourceStrings.GetString(-95989210))
        builder.Append(ResourceStrings.GetString(-95989222))
        builder.Append(ResourceStrings.GetString(-95989062))
        builder.Append(ResourceStrings.GetString(-95982246))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95989295))
        builder.Append(ResourceStrings.GetString(-95989306))
        builder.Append(ResourceStrings.GetString(-95982086))
        builder.Append(ResourceStrings.GetString(-95989178))
        builder.Append(ResourceStrings.GetString(-95982125))
        builder.Append(ResourceStrings.GetString(-95982134))
        builder.Append(ResourceStrings.GetString(-95982163))
        builder.Append(ResourceStrings.GetString(-95982193))
        builder.Append(ResourceStrings.GetString(-95982511))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95982541))
        builder.Append(ResourceStrings.GetString(-95982554))
        builder.Append(ResourceStrings.GetString(-95982590))
        builder.Append(ResourceStrings.GetString(-95982339))
        builder.Append(ResourceStrings.GetString(-95982399))
        builder.Append(ResourceStrings.GetString(-95982427))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95982455))
        builder.Append(ResourceStrings.GetString(-95981716))
        builder.Append(ResourceStrings.GetString(-95981776))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981783))
        builder.Append(ResourceStrings.GetString(-95981796))
        builder.Append(ResourceStrings.GetString(-95981577))
        builder.Append(ResourceStrings.GetString(-95990932))
        builder.Append(ResourceStrings.GetString(-95981614))
        builder.Append(ResourceStrings.GetString(-95981642))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981670))
        builder.Append(ResourceStrings.GetString(-95981955))
        builder.Append(ResourceStrings.GetString(-95982015))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95982024))
        builder.Append(ResourceStrings.GetString(-95982054))
        builder.Append(ResourceStrings.GetString(-95981827))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981865))
        builder.Append(ResourceStrings.GetString(-95981879))
        builder.Append(ResourceStrings.GetString(-95981919))
        builder.Append(ResourceStrings.GetString(-95990932))
        builder.Append(ResourceStrings.GetString(-95981614))
        builder.Append(ResourceStrings.GetString(-95981642))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981924))
        builder.Append(ResourceStrings.GetString(-95996659))
        builder.Append(ResourceStrings.GetString(-95996460))
        builder.Append(ResourceStrings.GetString(-95981937))
        builder.Append(ResourceStrings.GetString(-95983255))
        builder.Append(ResourceStrings.GetString(-95983294))
        builder.Append(ResourceStrings.GetString(-95983318))
        builder.Append(ResourceStrings.GetString(-95983118))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95983142))
        builder.Append(ResourceStrings.GetString(-95983174))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95983213))
        builder.Append(ResourceStrings.GetString(-95983495))
        builder.Append(ResourceStrings.GetString(-95983522))
        builder.Append(ResourceStrings.GetString(-95996460))
        builder.Append("}"c)
        ' -95983579, -95983616, -95983365, -95983403 and -95983440 from this group each come back
        ' once, in that order, as the fourth fragment of the next five nine-fragment groups.
        builder.Append(ResourceStrings.GetString(-95983579))
        builder.Append(ResourceStrings.GetString(-95983616))
        builder.Append(ResourceStrings.GetString(-95983365))
        builder.Append(ResourceStrings.GetString(-95983403))
        builder.Append(ResourceStrings.GetString(-95983440))
        builder.Append(ResourceStrings.GetString(-95983448))
        builder.Append(ResourceStrings.GetString(-95983484))
        builder.Append("}"c)
        ' Six blocks follow one layout: a leading fragment, -95997527, -95982781, seven more
        ' fragments, -95988333, one fragment, -95988706, one fragment, -95987807 and a brace. This
        ' block is the first of them. Changing any of the shared ids changes all six blocks
        ' together.
        builder.Append(ResourceStrings.GetString(-95982738))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95982781))
        builder.Append(ResourceStrings.GetString(-95982826))
        builder.Append(ResourceStrings.GetString(-95982599))
        builder.Append(ResourceStrings.GetString(-95982627))
        builder.Append(ResourceStrings.GetString(-95982716))
        builder.Append(ResourceStrings.GetString(-95983071))
        builder.Append(ResourceStrings.GetString(-95982869))
        builder.Append(ResourceStrings.GetString(-95982960))
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95984296))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95984345))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append("}"c)
        ' Each of the six blocks is followed by a nine-fragment group like this one and then a
        ' three-fragment group. The seventh fragment of the nine is -95997527. Its third fragment,
        ' here -95984517, also opens the short group that follows.
        builder.Append(ResourceStrings.GetString(-95984217))
        builder.Append(ResourceStrings.GetString(-95984255))
        builder.Append(ResourceStrings.GetString(-95984517))
        builder.Append(ResourceStrings.GetString(-95983579))
        builder.Append(ResourceStrings.GetString(-95984554))
        builder.Append(ResourceStrings.GetString(-95984589))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95984622))
        builder.Append(ResourceStrings.GetString(-95984395))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95984517))
        builder.Append(ResourceStrings.GetString(-95984423))
        builder.Append(ResourceStrings.GetString(-95984459))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95984485))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95982781))
        builder.Append(ResourceStrings.GetString(-95983760))
        builder.Append(ResourceStrings.GetString(-95983789))
        builder.Append(ResourceStrings.GetString(-95983817))
        builder.Append(ResourceStrings.GetString(-95983618))
        builder.Append(ResourceStrings.GetString(-95983717))
        builder.Append(ResourceStrings.GetString(-95984059))
        builder.Append(ResourceStrings.GetString(-95984118))
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95983950))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95983999))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95985407))
        builder.Append(ResourceStrings.GetString(-95985157))
        builder.Append(ResourceStrings.GetString(-95985195))
        builder.Append(ResourceStrings.GetString(-95983616))
        builder.Append(ResourceStrings.GetString(-95985232))
        builder.Append(ResourceStrings.GetString(-95985235))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95985268))
        builder.Append(ResourceStrings.GetString(-95985553))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95985195))
        builder.Append(ResourceStrings.GetString(-95985613))
        builder.Append(ResourceStrings.GetString(-95985617))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95985419))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95982781))
        builder.Append(ResourceStrings.GetString(-95985431))
        builder.Append(ResourceStrings.GetString(-95985460))
        builder.Append(ResourceStrings.GetString(-95985520))
        builder.Append(ResourceStrings.GetString(-95984809))
        builder.Append(ResourceStrings.GetString(-95984652))
        builder.Append(ResourceStrings.GetString(-95984706))
        builder.Append(ResourceStrings.GetString(-95985053))
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95985109))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95984902))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95978118))
        builder.Append(ResourceStrings.GetString(-95978157))
        builder.Append(ResourceStrings.GetString(-95978164))
        builder.Append(ResourceStrings.GetString(-95983365))
        builder.Append(ResourceStrings.GetString(-95978202))
        builder.Append(ResourceStrings.GetString(-95978238))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95978016))
        builder.Append(ResourceStrings.GetString(-95978045))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95978164))
        builder.Append(ResourceStrings.GetString(-95978073))
        builder.Append(ResourceStrings.GetString(-95978110))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95978392))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95982781))
        builder.Append(ResourceStrings.GetString(-95978403))
        builder.Append(ResourceStrings.GetString(-95978464))
        builder.Append(ResourceStrings.GetString(-95978492))
        builder.Append(ResourceStrings.GetString(-95978293))
        builder.Append(ResourceStrings.GetString(-95977624))
        builder.Append(ResourceStrings.GetString(-95977710))
        builder.Append(ResourceStrings.GetString(-95977513))
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95977569))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95977874))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95977746))
        builder.Append(ResourceStrings.GetString(-95977784))
        builder.Append(ResourceStrings.GetString(-95977822))
        builder.Append(ResourceStrings.GetString(-95983403))
        builder.Append(ResourceStrings.GetString(-95977827))
        builder.Append(ResourceStrings.GetString(-95979142))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95979175))
        builder.Append(ResourceStrings.GetString(-95979204))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95977822))
        builder.Append(ResourceStrings.GetString(-95979264))
        builder.Append(ResourceStrings.GetString(-95979012))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95979070))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95982781))
        builder.Append(ResourceStrings.GetString(-95979084))
        builder.Append(ResourceStrings.GetString(-95979113))
        builder.Append(ResourceStrings.GetString(-95979397))
        builder.Append(ResourceStrings.GetString(-95979486))
        builder.Append(ResourceStrings.GetString(-95979297))
        builder.Append(ResourceStrings.GetString(-95979383))
        builder.Append(ResourceStrings.GetString(-95978674))
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95978506))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95978555))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95978939))
        builder.Append(ResourceStrings.GetString(-95978948))
        builder.Append(ResourceStrings.GetString(-95978989))
        builder.Append(ResourceStrings.GetString(-95983440))
        builder.Append(ResourceStrings.GetString(-95978997))
        builder.Append(ResourceStrings.GetString(-95978779))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95978815))
        builder.Append(ResourceStrings.GetString(-95978844))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95978989))
        builder.Append(ResourceStrings.GetString(-95978872))
        builder.Append(ResourceStrings.GetString(-95980191))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95980217))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95982781))
        builder.Append(ResourceStrings.GetString(-95980228))
        builder.Append(ResourceStrings.GetString(-95980257))
        builder.Append(ResourceStrings.GetString(-95980061))
        builder.Append(ResourceStrings.GetString(-95980118))
        builder.Append(ResourceStrings.GetString(-95980473))
        builder.Append(ResourceStrings.GetString(-95980303))
        builder.Append(ResourceStrings.GetString(-95980362))
        builder.Append(ResourceStrings.GetString(-95988333))
        builder.Append(ResourceStrings.GetString(-95979650))
        builder.Append(ResourceStrings.GetString(-95988706))
        builder.Append(ResourceStrings.GetString(-95979699))
        builder.Append(ResourceStrings.GetString(-95987807))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95979571))
        builder.Append(ResourceStrings.GetString(-95979609))
        builder.Append(ResourceStrings.GetString(-95979647))
        builder.Append(ResourceStrings.GetString(-95979908))
        builder.Append(ResourceStrings.GetString(-95979945))
        builder.Append(ResourceStrings.GetString(-95979980))
        builder.Append(ResourceStrings.GetString(-95997527))
        builder.Append(ResourceStrings.GetString(-95980013))
        builder.Append(ResourceStrings.GetString(-95979786))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95979647))
        builder.Append(ResourceStrings.GetString(-95983448))
        builder.Append(ResourceStrings.GetString(-95979814))
        builder.Append("}"c)
        ' In the tail, the pair -95981197, -95981202 ends two different groups, so editing that
        ' text changes both groups together.
        builder.Append(ResourceStrings.GetString(-95979872))
        builder.Append(ResourceStrings.GetString(-95979886))
        builder.Append(ResourceStrings.GetString(-95981197))
        builder.Append(ResourceStrings.GetString(-95981202))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981236))
        builder.Append(ResourceStrings.GetString(-95981296))
        builder.Append(ResourceStrings.GetString(-95996070))
        builder.Append(ResourceStrings.GetString(-95981085))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981098))
        builder.Append(ResourceStrings.GetString(-95981134))
        builder.Append(ResourceStrings.GetString(-95981155))
        builder.Append(ResourceStrings.GetString(-95981448))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981482))
        builder.Append(ResourceStrings.GetString(-95981518))
        builder.Append(ResourceStrings.GetString(-95981197))
        builder.Append(ResourceStrings.GetString(-95981202))
        builder.Append("}"c)
        builder.Append(ResourceStrings.GetString(-95981539))
        builder.Append(ResourceStrings.GetString(-95981320))
        builder.Append(ResourceStrings.GetString(-95981374))
        builder.Append(ResourceStrings.GetString(-95981379))
        builder.Append("}"c)
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Its first three fragments are the ids BuildMessageBody appends near its end, but it
    ''' closes with -95981413 rather than -96006068. The result is typed Object and holds a
    ''' String.
    ''' </summary>
    Friend Function GetFooterText() As Object
        Dim builder As New StringBuilder(ResourceStrings.GetString(-96005842))
        builder.Append(ResourceStrings.GetString(-96006063))
        builder.Append(ResourceStrings.GetString(-96006051))
        ' -95981413 appears in no other method of this module.
        builder.Append(ResourceStrings.GetString(-95981413))
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Builds a notification body from fixed fragments and five slots: messageType, the title and
    ''' description chosen from it, recipientName and detailText. It does not call BuildMessage, so
    ''' the result carries no body style text or logos. Example: when messageType equals the text of
    ''' -95980688, both title slots get -95980694 and the description slot gets -95980713.
    ''' </summary>
    Friend Function BuildNotificationBody(ByVal detailText As String, ByVal recipientName As String, ByVal messageType As String) As String
        Dim builder As New StringBuilder
        Dim title As String = Nothing
        Dim description As String = Nothing
        ' Each case needs the string to equal one of the two resource values. Select Case on
        ' strings follows Option Compare, which is case-sensitive under the default Binary
        ' setting. For any other value, title and description stay Nothing. The + operator on
        ' strings treats Nothing as empty, so the body is still built, with those slots left
        ' blank.
        Select Case messageType
            ' Case expressions are checked in order and the first match wins. If both resource
            ' values were ever the same text, the second case could never run. Each Case
            ' expression calls GetString again on every call.
            Case ResourceStrings.GetString(-95980688)
                title = ResourceStrings.GetString(-95980694)
                description = ResourceStrings.GetString(-95980713)
            ' Both recognized types share description -95980713 and differ only in title.
            Case ResourceStrings.GetString(-95980674)
                title = ResourceStrings.GetString(-95980735)
                description = ResourceStrings.GetString(-95980713)
        End Select
        ' messageType is written into the output as well as used for selection, so even an
        ' unrecognized value appears in the body.
        builder.Append(ResourceStrings.GetString(-95980722) + messageType + ResourceStrings.GetString(-95980776))
        ' -95980657 and -95980931 are fixed and always sit between the line that carries
        ' messageType and the run that carries the title.
        builder.Append(ResourceStrings.GetString(-95980657))
        builder.Append(ResourceStrings.GetString(-95980931))
        ' title is inserted twice in this run of fragments, so both copies always match.
        builder.Append(ResourceStrings.GetString(-95981040) + title + ResourceStrings.GetString(-95980814) + title + ResourceStrings.GetString(-95973971) + description + ResourceStrings.GetString(-95974278))
        ' recipientName and detailText are placed between fragments with no encoding here.
        ' Callers pass them in the form they should take in the HTML.
        builder.Append(ResourceStrings.GetString(-95974300) + recipientName + ResourceStrings.GetString(-95974180) + detailText + ResourceStrings.GetString(-95974203))
        ' This is the same -96005842 fragment that BuildMessageBody appends twice and that
        ' GetFooterText starts with.
        builder.Append(ResourceStrings.GetString(-96005842))
        ' -95974224 is the last fragment of every notification body and appears nowhere else in
        ' this module.
        builder.Append(ResourceStrings.GetString(-95974224))
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Sends the fixed subject and body taken from resources, with empty cc and bcc lists
    ''' and no extra items. Returns True only when SendEmail completes
    ''' without throwing. The Boolean that SendEmail returns is not consulted.
    ''' </summary>
    Friend Function TrySendEmail(ByVal senderName As String, ByVal senderAddress As String, ByVal recipients As List(Of String), ByVal sendMode As Integer) As Boolean
        ' Stays False unless SendEmail returns normally. The Catch block never sets it.
        Dim success As Boolean = False
        ' The subject, the body and sourceApp (-95973569) all come from resources, so callers
        ' choose only the sender, the recipients and the send mode. isHtml is passed to SendEmail
        ' as False, and SendEmail hands it unchanged to the job.
        Dim subject As String = ResourceStrings.GetString(-95974228)
        Dim body As String = ResourceStrings.GetString(-95974243)
        Dim ccList As New List(Of String)
        Dim bccList As New List(Of String)
        Try
            ' senderName and senderAddress each fill both the sender slot and the reply slot.
            ' attachment is String.Empty and waitForSend is False. The cc and bcc lists are
            ' new, empty lists, not Nothing, while extraItems is Nothing.
            SendEmail(senderName, senderAddress, recipients, senderName, senderAddress, ccList, bccList, subject, body, String.Empty, sendMode, False, Nothing, False, ResourceStrings.GetString(-95973569))
            success = True
        Catch ex As Exception
            ' Every exception is caught here, shown with its message after a resource prefix,
            ' and tagged with the codes 34001, 34 and 0. It is not rethrown, so the caller
            ' sees only False.
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, ResourceStrings.GetString(-95973591) + ex.Message, 34001, 34, 0)
            ' Runs only on the failure path, after the error has been shown. A successful send
            ' leaves settings untouched by this method.
            AdvantageCommonCode.Settings.updateSettings(Nothing)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Sends one message through the relay web service. The request is serialized and the reply
    ''' deserialized with the same AppState.JsonSettings settings. There is no Try here, so a failure in
    ''' SendEncodedQuery or in deserializing the reply reaches the caller.
    ''' </summary>
    Friend Function SendPostmarkEmail(ByVal theEmail As PostmarkEmailTO) As SendPostmarkEmailResponse
        ' The order is BuildPostmarkRequest with messageType taken from -95973407, then
        ' SendEncodedQuery with the resulting JSON, then deserialization of the reply string. The
        ' result is whatever the relay returned, mapped onto SendPostmarkEmailResponse.
        Return JsonConvert.DeserializeObject(Of SendPostmarkEmailResponse)(WebRequestHelper.SendEncodedQuery(BuildPostmarkRequest(ResourceStrings.GetString(-95973407), theEmail)), AppState.JsonSettings)
    End Function

    ''' <summary>
    ''' Wraps theEmail in the request envelope. companyId is always 0, version keeps its class
    ''' default, and licenceId is looked up from the licence every time a request is built.
    ''' </summary>
    Private Function BuildPostmarkRequest(ByVal messageType As String, ByVal theEmail As PostmarkEmailTO) As String
        ' The object initializer runs after the default constructor, so version is already 1 when
        ' these four properties are set. getLicence is called again for every request.
        Dim request As SendPostmarkEmailWebRequest = New SendPostmarkEmailWebRequest With {
            .messageType = messageType,
            .licenceId = AdvantageCommonCode.Licencing.Licence.getLicence().id,
            .companyId = 0,
            .theEmail = theEmail
        }
        ' The string returned here is exactly what SendEncodedQuery receives. SendPostmarkEmail
        ' uses the same AppState.JsonSettings to read the reply.
        Return JsonConvert.SerializeObject(request, AppState.JsonSettings)
    End Function

    ''' <summary>
    ''' Sends one message through an EmailSendJob built from the caller's values and the
    ''' configured mail settings. No errors are handled here. An exception from reading
    ''' settings, from building the job or from Send reaches the caller.
    ''' </summary>
    Friend Function SendEmail(ByVal senderName As String, ByVal senderAddress As String, ByVal recipients As List(Of String), ByVal replyName As String, ByVal replyAddress As String, ByVal ccList As List(Of String), ByVal bccList As List(Of String), ByVal subject As String, ByVal body As String, ByVal attachment As String, ByVal sendMode As Integer, ByVal waitForSend As Boolean, ByVal extraItems As List(Of String), ByVal isHtml As Boolean, ByVal sourceApp As String) As Boolean
        ' The override is read from settings on every send, before any of the job's other
        ' settings.
        Dim overrideAddress As String = AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002544))
        ' When the override is non-empty, it replaces senderAddress only. recipients and
        ' replyAddress keep the caller's values. VB's <> treats Nothing as equal to
        ' String.Empty, so an override that comes back as Nothing also leaves senderAddress
        ' unchanged.
        If overrideAddress <> String.Empty Then
            senderAddress = overrideAddress
        End If
        ' The job constructor is positional and most of its parameters are Strings, so a
        ' swapped argument still compiles. From the fragment after attachment, the arguments map in
        ' order to sendMethod (setting -96002458) and sourceApp (from the caller). Then
        ' come server (-96002465), portNumber (-96002512, numeric), useSsl (-96002497,
        ' boolean), userName (-96002549), password (-96002307) and temporaryFolder
        ' (-95973415). Last are timeoutSeconds (-95973429) and retries (-95973468). Every
        ' setting is read again on each call to this method.
        Dim job As EmailSendJob = New EmailSendJob(senderName, senderAddress, recipients, replyName, replyAddress, ccList, bccList, subject, body, attachment, AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002458)), sourceApp, AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002465)), AdvantageCommonCode.Settings.getNumericValue(ResourceStrings.GetString(-96002512)), AdvantageCommonCode.Settings.getBooleanValue(ResourceStrings.GetString(-96002497)), AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002549)), AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002307)), AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-95973415)), AdvantageCommonCode.Settings.getNumericValue(ResourceStrings.GetString(-95973429)), AdvantageCommonCode.Settings.getNumericValue(ResourceStrings.GetString(-95973468)), extraItems, isHtml)
        ' The job exists only within this call. Its Boolean result is returned unchanged.
        Return job.Send(sendMode, waitForSend)
    End Function

    Friend NotInheritable Partial Class EmailSendJob
        ''' <summary>
        ''' The constructor does not assign status, messageParts or sendThread, so they start at
        ''' 0, Nothing and Nothing.
        ''' </summary>
        Private status As Integer
        Private senderName As String
        Private senderAddress As String
        Private recipients As List(Of String)
        Private replyName As String
        Private replyAddress As String
        Private ccList As List(Of String)
        Private bccList As List(Of String)
        Private subject As String
        Private body As String
        Private attachment As String
        ''' <summary>
        ''' Each explicit initializer gives its field the value the type has by default anyway.
        ''' Field initializers run at the start of the constructor, before its body, so these values
        ''' hold until the constructor's own assignments replace them.
        ''' </summary>
        Private extraItems As List(Of String) = Nothing
        Private isHtml As Boolean = False
        Private messageParts As List(Of List(Of String)) = Nothing
        Private sendMethod As String = Nothing
        Private sourceApp As String = Nothing
        Private server As String = Nothing
        ''' <summary>
        ''' In a real send, portNumber is filled from a numeric setting read in SendEmail. Here 0 is
        ''' only the value before the constructor's second group of assignments.
        ''' </summary>
        Private portNumber As Integer = 0
        Private useSsl As Boolean = False
        Private userName As String = Nothing
        Private password As String = Nothing
        Private temporaryFolder As String = Nothing
        ''' <summary>
        ''' timeoutSeconds and retries have no initializer. Integer fields start at 0, the same as
        ''' the explicit initializers above give.
        ''' </summary>
        Private timeoutSeconds As Integer
        Private retries As Integer
        Private sendThread As Thread = Nothing

        ''' <summary>
        ''' Stores each argument as given. The list parameters are assigned as references, so
        ''' the job holds the caller's List objects, not copies.
        ''' </summary>
        Friend Sub New(ByVal senderName As String, ByVal senderAddress As String, ByVal recipients As List(Of String), ByVal replyName As String, ByVal replyAddress As String, ByVal ccList As List(Of String), ByVal bccList As List(Of String), ByVal subject As String, ByVal body As String, ByVal attachment As String, ByVal sendMethod As String, ByVal sourceApp As String, ByVal server As String, ByVal portNumber As Integer, ByVal useSsl As Boolean, ByVal userName As String, ByVal password As String, ByVal temporaryFolder As String, ByVal timeoutSeconds As Integer, ByVal retries As Integer, ByVal extraItems As List(Of String), ByVal isHtml As Boolean)
            ' Me. is needed because each parameter has the same name as its field. Without it the
            ' assignment would target the parameter, and the field would keep its default.
            Me.senderName = senderName
            Me.senderAddress = senderAddress
            Me.recipients = recipients
            Me.replyName = replyName
            Me.replyAddress = replyAddress
            Me.ccList = ccList
            Me.bccList = bccList
            Me.subject = subject
            Me.body = body
            Me.attachment = attachment
            Me.extraItems = extraItems
            Me.isHtml = isHtml
            ' CollectAddressLists runs between the two groups of assignments. At that point senderName
            ' through isHtml already hold the caller's values. sendMethod, sourceApp,
            ' server, portNumber, userName, password, useSsl, temporaryFolder,
            ' timeoutSeconds and retries still hold their field defaults: Nothing, 0 or False.
            ' Moving this call, or moving an assignment across it, changes which values
            ' CollectAddressLists can see.
            CollectAddressLists()
            ' These ten assignments run one after another with no call between them, so their
            ' order among themselves does not change the final state.
            Me.sendMethod = sendMethod
            Me.sourceApp = sourceApp
            Me.server = server
            Me.portNumber = portNumber
            Me.userName = userName
            Me.password = password
            Me.useSsl = useSsl
            Me.temporaryFolder = temporaryFolder
            Me.timeoutSeconds = timeoutSeconds
            Me.retries = retries
        End Sub
    End Class

    ''' <summary>
    ''' Serialized inside PostmarkEmailTO.attachments. Under default naming, its property names
    ''' become JSON names.
    ''' </summary>
    <System.Serializable(), System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PostmarkAttachment
        ''' <summary>
        ''' All three properties start as Nothing, and nothing in this module sets them.
        ''' </summary>
        Public Property name As String
        Public Property contentType As String
        Public Property content As String
    End Class

    ''' <summary>
    ''' Sent as the theEmail member of SendPostmarkEmailWebRequest. Under default naming, each
    ''' property name becomes a JSON name, so a rename changes what the relay receives.
    ''' </summary>
    <System.Serializable(), System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PostmarkEmailTO
        ''' <summary>
        ''' toEmailAddressList holds all recipient addresses as a single String, so how several
        ''' addresses are combined is left to the caller that fills it.
        ''' </summary>
        Public Property fromName As String
        Public Property fromEmailAddress As String
        Public Property toEmailAddressList As String
        Public Property subject As String
        Public Property html As String
        ''' <summary>
        ''' attachments stays Nothing unless the caller sets it. An empty list and Nothing are
        ''' different values, and how each is written depends on the serializer settings.
        ''' </summary>
        Public Property attachments As List(Of PostmarkAttachment)
        ''' <summary>
        ''' sourceApp travels inside the email object itself, separate from the messageType on the
        ''' request envelope.
        ''' </summary>
        Public Property sourceApp As String
    End Class

    ''' <summary>
    ''' Filled from the relay's reply by JsonConvert with the AppState.JsonSettings settings. When the
    ''' reply lacks a property, it keeps its default: False for success, Nothing for message.
    ''' </summary>
    <System.Serializable(), System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SendPostmarkEmailResponse
        Public Property success As Boolean
        Public Property message As String
    End Class

    ''' <summary>
    ''' JsonConvert writes these property names into the request body. Under default naming,
    ''' renaming a property changes the JSON the relay receives.
    ''' </summary>
    <System.Serializable(), System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SendPostmarkEmailWebRequest
        ''' <summary>
        ''' Nothing in this module sets version, so every request built by BuildPostmarkRequest
        ''' carries 1.
        ''' </summary>
        Public Property version As Integer = 1
        ''' <summary>
        ''' Set from BuildPostmarkRequest's messageType argument, which SendPostmarkEmail always
        ''' fills from resource -95973407.
        ''' </summary>
        Public Property messageType As String
        ''' <summary>
        ''' Holds the id of the licence that getLicence returned at the moment the request was
        ''' built.
        ''' </summary>
        Public Property licenceId As Integer
        Public Property companyId As Integer
        ''' <summary>
        ''' This is the caller's object as passed in. BuildPostmarkRequest sets no property on it.
        ''' </summary>
        Public Property theEmail As PostmarkEmailTO
    End Class

End Module
