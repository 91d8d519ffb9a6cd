Imports System.Windows.Forms

''' <summary>
''' A flow layout panel container that houses panels that can be expanded or contracted by the user.
''' </summary>


Public Class CollapsiblePanelContainer
    Inherits FlowLayoutPanel

#Region "Class Variables"
    Private mnuRightClick As ContextMenuStrip = New ContextMenuStrip
    Private mnuRightClickParent As ContextMenuStrip = New ContextMenuStrip
    Private buttonList As Dictionary(Of String, Button) = New Dictionary(Of String, Button)
    Private buttonFlpMappings As Dictionary(Of Button, FlowLayoutPanel) = New Dictionary(Of Button, FlowLayoutPanel)
    ''' <summary>
    ''' Holds buttonList keys (names without the "lbl_panel_" prefix), never duplicated.
    ''' </summary>
    Private highlightedLabels As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Full Name of the previously clicked label, compared in lblClicked before it is overwritten.
    ''' </summary>
    Private lastLabel As String = String.Empty
    Private mLastLabelClicked As PartitionedButton
    Private mDefaultHoverBackColour As Color = Color.AliceBlue
    Private mDefaultHoverForeColour As Color = Color.Black
    ''' <summary>
    ''' Changing these colours repaints nothing at once; they take effect on the next highlightLabel
    ''' or unhighlightLabel call.
    ''' </summary>
    Private mDefaultHighlightBackColour As Color = Color.White
    Private mDefaultHighlightForeColour As Color = Color.Blue
    Private mDefaultBackColour As Color = Color.Transparent
    Private mDefaultForeColour As Color = Color.Black
#End Region

#Region "Properties"

    ''' <summary>
    ''' Typed as Button but holds the PartitionedButton from the latest click, including clicks made
    ''' through performLabelClick. It is Nothing before the first click.
    ''' </summary>
    Public ReadOnly Property lastLabelClicked As Button
        Get
            Return mLastLabelClicked
        End Get
    End Property

    Public Property DefaultHoverBackColour As Color
        Get
            Return mDefaultHoverBackColour
        End Get
        Set(value As Color)
            mDefaultHoverBackColour = value
        End Set
    End Property

    Public Property DefaultHoverForeColour As Color
        Get
            Return mDefaultHoverForeColour
        End Get
        Set(value As Color)
            mDefaultHoverForeColour = value
        End Set
    End Property

    Public Property DefaultHighlightBackColour As Color
        Get
            Return mDefaultHighlightBackColour
        End Get
        Set(value As Color)
            mDefaultHighlightBackColour = value
        End Set
    End Property

    Public Property DefaultHighlightForeColour As Color
        Get
            Return mDefaultHighlightForeColour
        End Get
        Set(value As Color)
            mDefaultHighlightForeColour = value
        End Set
    End Property

    Public Property DefaultBackColour As Color
        Get
            Return mDefaultBackColour
        End Get
        Set(value As Color)
            mDefaultBackColour = value
        End Set
    End Property

    Public Property DefaultForeColour As Color
        Get
            Return mDefaultForeColour
        End Get
        Set(value As Color)
            mDefaultForeColour = value
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' Whether the last label clicked is a toplevel label or not
    ''' </summary>
    Public Function isLastClickedLabelTopLevel() As Boolean
        ' Headers get the "lbl_panel_" prefix in addPanel; child labels are named from the panel
        ' name and their text instead.
        If lastLabelClicked.Name.StartsWith("lbl_panel_") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fires when a label is clicked, used to populate the main window
    ''' </summary>
    Public Sub lblClicked(sender As Object, e As EventArgs)
        ' Only PartitionedButtons created by addPanel and addLabelToPanel are wired to this
        ' handler.
        Dim newSender As PartitionedButton = sender

        'if the button is a header label, expand the panel
        If newSender.Name.StartsWith("lbl_panel_") Then
            ' Only header buttons have a panel mapping, which is why this lookup sits inside the
            ' prefix check.
            Dim lastClickedContext As Panel = buttonFlpMappings.Item(newSender)

            Dim labelName() As String = lastLabel.Trim.Split()
            Dim panelName As String = labelName(0)

            ' The toggle is skipped when this header's name begins with "lbl_panel_", then the
            ' first whitespace-separated word of the previous name, then "_". With no previous
            ' click that word is empty.
            If Not newSender.Name.StartsWith("lbl_panel_" & panelName & "_") Then
                expandOrContractPanel(lastClickedContext, newSender, ExpandPanelStyle.EXPAND_AND_CONTRACT, False)

            End If


        End If

        ' After a click exactly one label stays highlighted: every label is reset to the default
        ' colours first.
        unhighlightAllLabels()
        highlightLabel(newSender.Name)
        lastLabel = newSender.Name
        mLastLabelClicked = CType(newSender, PartitionedButton)

        'raise the event
        If ReferenceEquals(Me.Events("labelClicked"), Nothing) = False Then RaiseEvent labelClicked(sender, e)
    End Sub

    ''' <summary>
    ''' Handlers are stored in the control's Events list under a string key. Lookup returns Nothing
    ''' when none are attached, which is why the RaiseEvent calls are guarded.
    ''' </summary>
    Public Custom Event labelClicked As EventHandler
        AddHandler(value As EventHandler)
            Me.Events.AddHandler("labelClicked", value)
        End AddHandler
        RemoveHandler(value As EventHandler)
            Me.Events.RemoveHandler("labelClicked", value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            CType(Me.Events("labelClicked"), EventHandler).Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Fires whena label is double clicked, used to make the panel switch to detail view
    ''' </summary>
    Public Sub lblDoubleClicked(sender As Object, e As EventArgs)

        'raise the event
        If ReferenceEquals(Me.Events("labelDoubleClicked"), Nothing) = False Then RaiseEvent labelDoubleClicked(sender, e)
    End Sub

    ''' <summary>
    ''' Fires when a label is double clicked, used to shift the panel to a detailed view
    ''' </summary>
    Public Custom Event labelDoubleClicked As EventHandler
        AddHandler(value As EventHandler)
            Me.Events.AddHandler("labelDoubleClicked", value)
        End AddHandler
        RemoveHandler(value As EventHandler)
            Me.Events.RemoveHandler("labelDoubleClicked", value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            CType(Me.Events("labelDoubleClicked"), EventHandler).Invoke(sender, e)
        End RaiseEvent
    End Event
#End Region

#Region "Panel Functions"

    ''' <summary>
    ''' Add a pnl to our container pnl. This pnl will be hidden/shown by being clicked
    ''' </summary>
    ''' <param name="panelName">The top level &amp; second level name. Eg {"Category", "Subcategory"}</param>
    ''' <param name="partitionWidths">The width of the top level text, second level text, and third level text. Eg {200,200,10}</param>
    Public Sub addPanel(ByVal panelName() As String, ByVal partitionWidths() As Integer)
        Dim totalPartitionWidth As Integer = 0
        For Each wid As Integer In partitionWidths
            totalPartitionWidth += wid
        Next

        ' Pads the last partition so the header spans the container width less 20 pixels. For
        ' example, width 500 with {200,200,10} makes the last 90 (480 in total). Wider sets are
        ' left as they are. The caller's array is changed in place.
        If totalPartitionWidth < (Me.Width - 20) Then
            Dim extraSpaceCreated As Integer = (Me.Width - 20) - totalPartitionWidth
            partitionWidths(partitionWidths.Length - 1) += extraSpaceCreated
        End If

        Dim newPanel As New FlowLayoutPanel
        ' A new panel starts collapsed: AutoSize stays False and its height is set to the header's
        ' height below.
        newPanel.AutoSize = False
        newPanel.FlowDirection = FlowDirection.TopDown
        newPanel.Width = Me.Width - 30

        Dim lbl As PartitionedButton = New PartitionedButton()
        lbl.BackColor = Color.Transparent
        lbl.FlatStyle = FlatStyle.Flat
        lbl.TextAlign = ContentAlignment.MiddleLeft
        lbl.PartitionWidths = partitionWidths
        lbl.MultiText = panelName
        ' For example, {"Category","Subcategory"} names the header
        ' "lbl_panel_Category_Subcategory", while the panel and its buttonList key are
        ' "Category_Subcategory".
        lbl.Name = "lbl_panel_" & String.Join("_", panelName)
        lbl.FlatAppearance.MouseOverBackColor = Color.AliceBlue
        lbl.FlatAppearance.MouseDownBackColor = Color.AliceBlue
        lbl.FlatAppearance.BorderSize = 0
        lbl.Cursor = Cursors.Hand
        ' All headers share one menu, and addRightClickMenuToParentLabels replaces its items for
        ' every header at once.
        lbl.ContextMenuStrip = mnuRightClickParent
        AddHandler lbl.Click, AddressOf lblClicked
        AddHandler lbl.DoubleClick, AddressOf lblDoubleClicked

        'add the label to the panel
        newPanel.Controls.Add(lbl)

        'add the panel to the control
        newPanel.Name = String.Join("_", panelName)
        newPanel.Height = lbl.Height
        Me.Controls.Add(newPanel)

        'add our panel to the dictionary of buttons for this control
        buttonList.Add(newPanel.Name, lbl)
        ' A duplicate panel name throws ArgumentException from buttonList.Add after the panel is
        ' already in Controls.
        buttonFlpMappings.Add(lbl, newPanel)

    End Sub

    ''' <summary>
    ''' Adds a label to a pnl
    ''' </summary>
    ''' <param name="panelName">The name of the panel to add this label to</param>
    ''' <param name="newLabelText">The text of the new label</param>
    Public Sub addLabelToPanel(ByVal panelName As String, ByVal newLabelText() As String, ByVal partitionWidths() As Integer)
        ' panelName must be a key from addPanel; an unknown one throws KeyNotFoundException before
        ' anything is created. A collapsed panel keeps its header height, so the new label stays
        ' clipped until the panel is expanded.
        Dim panelToAddTo As FlowLayoutPanel = buttonFlpMappings.Item(buttonList.Item(panelName))

        'create the new label
        Dim value = New PartitionedButton
        value.BackColor = Color.Transparent
        value.FlatStyle = FlatStyle.Flat
        value.TextAlign = ContentAlignment.MiddleLeft
        value.FlatAppearance.MouseOverBackColor = Color.AliceBlue
        value.FlatAppearance.MouseDownBackColor = Color.AliceBlue
        value.FlatAppearance.BorderSize = 0
        value.Cursor = Cursors.Hand
        value.PartitionWidths = partitionWidths
        value.MultiText = newLabelText
        ' There is no separator between panel name and text: panel "Cat_Sub" with {"Item","1"}
        ' gives "Cat_SubItem_1". This is also the buttonList key, so a repeat throws on Add.
        value.Name = panelName & String.Join("_", newLabelText)
        ' All child labels share one menu, and addRightClickMenuToChildLabels replaces its items
        ' for all of them.
        value.ContextMenuStrip = mnuRightClick
        AddHandler value.Click, AddressOf lblClicked
        AddHandler value.DoubleClick, AddressOf lblDoubleClicked

        'add the button to the hashtable
        buttonList.Add(value.Name, value)

        'add our new label to the panel
        panelToAddTo.Controls.Add(value)

        'refresh the panel
        panelToAddTo.Refresh()

    End Sub

    ''' <summary>
    ''' Replaces rather than appends. Items appear in the dictionary's key order, and each one calls
    ''' its handler when clicked.
    ''' </summary>
    Public Sub addRightClickMenuToChildLabels(ByVal menuOptions As Dictionary(Of String, EventHandler))
        mnuRightClick.Items.Clear()


        For Each key As String In menuOptions.Keys
            Dim mnuOption As ToolStripMenuItem = New ToolStripMenuItem(key, Nothing, menuOptions.Item(key))
            mnuRightClick.Items.Add(mnuOption)
        Next
    End Sub

    Public Sub addRightClickMenuToParentLabels(ByVal menuOptions As Dictionary(Of String, EventHandler))
        mnuRightClickParent.Items.Clear()

        For Each key As String In menuOptions.Keys
            Dim mnuOption As ToolStripMenuItem = New ToolStripMenuItem(key, Nothing, menuOptions.Item(key))
            mnuRightClickParent.Items.Add(mnuOption)
        Next
    End Sub

    ''' <summary>
    ''' Expands or contracts the panel
    ''' </summary>
    ''' <param name="pnl">The panel to expand or collapse</param>
    ''' <param name="lbl">The label that was clicked</param>
    Private Sub expandOrContractPanel(ByRef pnl As Panel, ByRef lbl As Button, ByVal expandStyle As ExpandPanelStyle, ByVal skipDelay As Boolean)

        ' pnl.AutoSize marks the state, True meaning expanded. CONTRACT_ONLY on a collapsed panel
        ' does nothing. EXPAND_ONLY on an expanded panel runs the expand branch again, which
        ' re-scrolls it into view.
        If pnl.AutoSize = True AndAlso expandStyle <> ExpandPanelStyle.EXPAND_ONLY Then

            'set the autosize so label positions dont get messed up
            pnl.AutoSize = False

            'set the width of the panel
            pnl.Width = lbl.Width

            If skipDelay = False Then
                ' Step count is twice the control count. Every panel from addPanel holds its
                ' header, so there are at least 2 steps and no division by zero. For example, 3
                ' controls give 6 steps.
                Dim timesToReScale As Integer = (pnl.Controls.Count * 10) / 5
                Dim heightToShrinkAfterItemCollapesed As Integer = lbl.Height
                ' The step is rounded: a height of 130 with a 30-pixel header over 6 steps shrinks
                ' 17 per step. The final pnl.Size = lbl.Size snaps off any overshoot.
                Dim heightToShrink As Integer = (pnl.Height - heightToShrinkAfterItemCollapesed) / timesToReScale

                'animate the effect
                For i As Integer = 1 To timesToReScale
                    pnl.Height -= heightToShrink
                    ' Refresh repaints synchronously so each step shows, and it holds the UI
                    ' thread for the whole loop.
                    Me.Refresh()
                Next
            End If

            'set the height
            pnl.Size = lbl.Size

        ElseIf expandStyle <> ExpandPanelStyle.CONTRACT_ONLY Then
            If skipDelay = False Then
                Dim timesToReScale As Integer = (pnl.Controls.Count * 10) / 5
                ' Grows toward PreferredSize, the height with every label laid out. Setting
                ' AutoSize afterwards absorbs any rounding left over.
                Dim heightToGrow As Integer = (pnl.PreferredSize.Height - pnl.Height) / timesToReScale
                For i As Integer = 1 To timesToReScale
                    pnl.Height += heightToGrow
                    Me.Refresh()
                Next
            End If

            pnl.AutoSize = True


            'scroll into view. This only works after the autosize is set so the code doesn't scroll when the panel is resizing
            scrollToPanel(lbl.Name)
        End If


        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Expand the panel
    ''' </summary>
    ''' <param name="panelName">The panel to expand</param>
    Public Sub expandOrContractPanel(ByVal panelName As String, expandStlye As ExpandPanelStyle, Optional skipDelay As Boolean = False)
        ' panelName must be a header key. A child label has no entry in buttonFlpMappings, so
        ' passing its key throws KeyNotFoundException.
        Dim pnl As Panel = buttonFlpMappings.Item(buttonList.Item(panelName))
        Dim lbl As Button = buttonList.Item(panelName)

        expandOrContractPanel(pnl, lbl, expandStlye, skipDelay)
    End Sub

#End Region

#Region "Label Functions"


    ''' <summary>
    ''' Unhighlights all labels
    ''' </summary>
    Public Sub unhighlightAllLabels()
        ' Iterates a copy because unhighlightLabel removes entries from highlightedLabels, and
        ' changing the live list inside For Each throws.
        Dim labelsToUnhighlight As List(Of String) = New List(Of String)
        labelsToUnhighlight.AddRange(highlightedLabels)
        For Each labelName As String In labelsToUnhighlight
            unhighlightLabel(labelName)
        Next
    End Sub

    ''' <summary>
    ''' Unhighlights a label
    ''' </summary>
    Public Sub unhighlightLabel(ByVal labelName As Object)
        ' highlightLabel adds the name to highlightedLabels while painting the default colours, so
        ' the Remove after it has to follow.
        highlightLabel(labelName, DefaultBackColour, DefaultForeColour)

        If highlightedLabels.Contains(labelName) Then highlightedLabels.Remove(labelName)
    End Sub

    ''' <summary>
    ''' Highlights a label
    ''' </summary>
    Public Sub highlightLabel(ByVal fullLabelName As String)
        highlightLabel(fullLabelName, DefaultHighlightBackColour, DefaultHighlightForeColour)
    End Sub

    ''' <summary>
    ''' Highlights a label
    ''' </summary>
    Public Sub highlightLabel(ByVal panelName As String, ByVal labelName As String, ByVal backColour As Color, ByVal foreColour As Color)
        ' Joins the parts with "_", which equals a header's key when given its two name parts.
        highlightLabel(panelName & "_" & labelName, backColour, foreColour)
    End Sub

    ''' <summary>
    ''' Highlights a label
    ''' </summary>
    Public Sub highlightLabel(ByVal labelName As String, ByVal backColour As Color, ByVal foreColour As Color)

        If labelName.StartsWith("lbl_panel_") Then labelName = labelName.Remove(0, 10)

        ' An unknown name throws KeyNotFoundException before anything is recorded or recoloured.
        Dim btn As Button = buttonList.Item(labelName)

        'add our label to the list if it doesnt already exist
        If highlightedLabels.Contains(labelName) = False Then
            highlightedLabels.Add(labelName)
        End If

        btn.BackColor = backColour
        btn.ForeColor = foreColour
    End Sub

    ''' <summary>
    ''' Scrolls a panel into view
    ''' </summary>
    Public Sub scrollToPanel(ByVal panelName As String)
        If panelName.StartsWith("lbl_panel_") Then panelName = panelName.Remove(0, 10)

        Dim btn As Button = buttonList.Item(panelName)
        ' Scrolls to the button's parent panel rather than to the button itself.
        Me.ScrollControlIntoView(btn.Parent)
    End Sub

    ''' <summary>
    ''' Performs a click action to a label
    ''' </summary>
    Public Sub performLabelClick(ByVal lblName As String)

        If lblName.StartsWith("lbl_panel_") Then
            lblName = lblName.Substring(10)
        End If

        ' PerformClick raises Click, so lblClicked runs with its highlighting, toggling and
        ' labelClicked event. It does nothing when the button is disabled or not visible.
        buttonList.Item(lblName).PerformClick()
    End Sub

    ''' <summary>
    ''' Fresh collections replace the old ones. The removed controls are not disposed, and both
    ''' right-click menus keep their items for labels added later.
    ''' </summary>
    Public Sub clear()
        buttonList = New Dictionary(Of String, Button)
        buttonFlpMappings = New Dictionary(Of Button, FlowLayoutPanel)
        highlightedLabels = New List(Of String)
        lastLabel = String.Empty
        Me.Controls.Clear()
    End Sub

#End Region

#Region "Panel Enums"
    Public Enum ExpandPanelStyle
        EXPAND_AND_CONTRACT = 0
        EXPAND_ONLY = 1
        CONTRACT_ONLY = 2
    End Enum
#End Region


End Class
