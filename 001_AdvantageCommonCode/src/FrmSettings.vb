''' <summary>
''' A settings dialog that builds its editing rows at run time from the parameter registry in
''' Settings, filtered by section, selected operation and licence, and writes the edits back on
''' save. PopulateSections must be called first: it clears the panel and calls populate for each
''' allowed section, and populate places every row through showSetting, either in a per-operation
''' expandable box or in a one-row panel, sometimes adding parameters fetched from the server. Each
''' entry control carries its parameter key as Name and its Parameter as Tag, which is how
''' collapseAll, the browse handlers and saveChanges find rows again. Edits raise onchangeToForm and
''' updateLayout, and updateLayout reruns collapseAll to show or hide rows whose dependencies
''' changed. saveChanges checks confirmation pairs, stores local values through Settings, then sends
''' changed server parameters and restores their old values if that fails.
''' </summary>
Public Class FrmSettings

    ''' <summary>
    ''' Set by every edit through onchangeToForm and cleared only by a profile restore, so it stays
    ''' True after a save.
    ''' </summary>
    Friend _settingsChanged As Boolean = False
    ''' <summary>
    ''' Set only when a save finishes with both the local write and any server update succeeding.
    ''' </summary>
    Friend _settingsSaved As Boolean = False
    ''' <summary>
    ''' True from an edit until the next successful save or profile restore; cancel uses it to
    ''' decide whether to ask before discarding.
    ''' </summary>
    Friend _changesPending As Boolean = False

    ''' <summary>
    ''' These three hold the arguments of the last PopulateSections call so restoreFromProfile can
    ''' rebuild the same view; _programTab is only stored, never read, in this class.
    ''' </summary>
    Private _operation As Licencing.Operation
    Private _programTab As Licencing.ProgramTab
    Private _sectionToShow As Settings.SettingsSection

    ''' <summary>
    ''' Parameters on screen that name a confirmation parameter. showSetting fills it and
    ''' PopulateSections replaces it, so saveChanges relies on PopulateSections having run first.
    ''' </summary>
    Private confirmableParams As List(Of Settings.Parameter) = Nothing

    ''' <summary>
    ''' Holds every tooltip made for the current rows and the Save button, so a rebuild can dispose
    ''' them all.
    ''' </summary>
    Private settingToolTips As New List(Of ToolTip)
    ''' <summary>
    ''' Makes the server block appear at most once per PopulateSections, even though populate runs
    ''' once for each section.
    ''' </summary>
    Private serverParamsShown As Boolean = False

    ''' <summary>
    ''' Set when populate adds a section header or server parameters; nothing in this class sets it
    ''' back to False.
    ''' </summary>
    Friend _hasSections As Boolean = False

    ''' <summary>
    ''' Rebuilds the whole panel for one section, or for every section when NONE is passed, and
    ''' resets the status line.
    ''' </summary>
    Friend Sub PopulateSections(ByVal sectionToShow As Settings.SettingsSection, ByVal tabToShow As Licencing.ProgramTab, ByVal operationToShow As Licencing.Operation)
        Me._sectionToShow = sectionToShow
        Me._programTab = tabToShow
        Me._operation = operationToShow

        ' Layout is suspended while old rows are removed and new ones added, then resumed once at
        ' the end.
        Me.SettingsPanel.SuspendLayout()
        For Each oldTip As ToolTip In settingToolTips
            oldTip.Dispose()
        Next
        settingToolTips.Clear()
        ' The controls are copied out first because Clear empties the collection, and the copy
        ' keeps a reference to each one so it can still be disposed.
        Dim oldControls As New List(Of Control)
        For Each oc As Control In Me.SettingsPanel.Controls
            oldControls.Add(oc)
        Next
        Me.SettingsPanel.Controls.Clear()
        For Each oc As Control In oldControls
            oc.Dispose()
        Next

        ' A fresh list on each rebuild means parameters from rows that were removed are never
        ' checked on save.
        confirmableParams = New List(Of Settings.Parameter)
        serverParamsShown = False

        ' Walks every value of the SettingsSection enum, so sections appear in enum order.
        For Each t In System.Enum.GetValues(GetType(Settings.SettingsSection))
            Dim section As Settings.SettingsSection = CType(t, Settings.SettingsSection)
            If sectionToShow = Settings.SettingsSection.NONE Or sectionToShow = section Then

                ' Precedence groups this as (licence present AndAlso section licensed) Or no
                ' licence, so the SAGE50ACCOUNTS section is skipped only when a licence exists and
                ' does not cover it.
                If section = Settings.SettingsSection.SAGE50ACCOUNTS AndAlso Not (Licencing.Licence.getLicence IsNot Nothing AndAlso Licencing.Licence.getLicence.isProductSectionLicensed(Licencing.ProgramTab.SAGE50ACCOUNTS) = True Or Licencing.Licence.getLicence Is Nothing) Then
                    Continue For
                End If

                ' Same rule as above, applied to the ACT section.
                If section = Settings.SettingsSection.ACT AndAlso Not (Licencing.Licence.getLicence IsNot Nothing AndAlso Licencing.Licence.getLicence.isProductSectionLicensed(Licencing.ProgramTab.ACT) = True Or Licencing.Licence.getLicence Is Nothing) Then
                    Continue For
                End If

                Me.populate(section)
            End If
        Next

        Me.SettingsPanel.ResumeLayout()

        Me.StatusLabel.Text = String.Empty
        Me.StatusLabel.ForeColor = Color.Black

        ' The Save button's tooltip also goes into settingToolTips, so the next rebuild disposes
        ' it instead of stacking a second one.
        Dim t2 As New ToolTip
        t2.SetToolTip(Me.SaveButton, GlobalDefaultsAC.FRM_SETTINGS_OK_TOOLTIP)
        settingToolTips.Add(t2)

    End Sub

    ''' <summary>
    ''' Builds one section's rows and adds them to SettingsPanel in this order: header, one-row
    ''' panels, expandable boxes, spacer, separator. Nothing is added when no row qualifies.
    ''' </summary>
    Private Sub populate(ByVal section As Settings.SettingsSection)
        Dim expandables As New Dictionary(Of Licencing.OperationId, AdvantageControls.ExpandableGroupbox)
        Dim nonExpandables As New List(Of Panel)

        Dim setting As Settings.Parameter

        ' Row counter for each operation box. It is passed ByRef to showSetting, which increments
        ' it, so it serves as both the next row index and the row count used for the box height.
        Dim operationEdits As New Dictionary(Of Licencing.OperationId, Integer)

        For Each x As String In Settings.getParameters.Keys
            setting = Settings.getParameters(x)

            If setting.section = section Then
                ' With an operation selected, only parameters that list that operation's id are
                ' shown.
                If _operation Is Nothing OrElse setting.showForOperations.Contains(_operation.id) Then

                    ' Precedence makes this (licence present AndAlso parameter licensed) Or one of
                    ' the five system-style sections Or no licence, and the parameter must also
                    ' not be hidden. Parameters in those system sections therefore show even when
                    ' the licence does not cover them.
                    If (Licencing.Licence.getLicence IsNot Nothing AndAlso Licencing.Licence.getLicence.checkLicenceForParameter(setting) = True Or setting.section = Settings.SettingsSection.GLOBALS Or setting.section = Settings.SettingsSection.SERVER_CONNECTION Or setting.section = Settings.SettingsSection.SYSTEM Or setting.section = Settings.SettingsSection.SYSTEM_DATABASES Or setting.section = Settings.SettingsSection.SYSTEM_ATTACHMENTS Or Licencing.Licence.getLicence Is Nothing) And setting.isHiddenSetting = False Then

                        ' Covered parameters that are not global to their section go into a box
                        ' for their operation, but only when no single operation is selected.
                        ' Every other row, including all rows when an operation is selected, gets
                        ' its own one-row panel.
                        If (Licencing.Licence.getLicence IsNot Nothing AndAlso Licencing.Licence.getLicence.checkLicenceForParameter(setting) = True Or Licencing.Licence.getLicence Is Nothing) And setting.isGlobalToSection = False And _operation Is Nothing Then
                            'if it is not global to section put it in an expandable group box
                            Dim opid As Licencing.OperationId = setting.showForOperations(0)
                            ' The owning operation is the first entry of showForOperations, so a
                            ' parameter listed for several operations appears only in the first
                            ' one's box.
                            Dim o As Licencing.Operation = Licencing.Operation.getOperationById(opid)
                            If Not expandables.ContainsKey(opid) Then
                                expandables.Add(opid, New AdvantageControls.ExpandableGroupbox)
                                ' Box width is the panel width less 122 pixels (40 + 72 + 10); for
                                ' example, a 600 pixel panel gives 478.
                                expandables(opid).Width = Me.SettingsPanel.Width - 40 - 72 - 10
                                expandables(opid).Anchor = AnchorStyles.Left Or AnchorStyles.Right
                                expandables(opid).Caption = o.name
                                expandables(opid).ForeColor = Color.Black
                                operationEdits.Add(opid, 0)
                            End If

                            ' showSetting works out the row's y from operationEdits(opid), so rows
                            ' inside a box stack 35 pixels apart.
                            Me.showSetting(x, setting, expandables(opid), operationEdits(opid), False, False)
                        Else
                            Dim controlNonExpander As New Panel
                            ' One-row panels, the header and the separator all share the width of
                            ' SettingsPanel less 23.
                            controlNonExpander.Width = Me.SettingsPanel.Width - 23
                            controlNonExpander.AutoScroll = False
                            controlNonExpander.Margin = New Padding(0)

                            ' pindex is only a throwaway counter: with nonExpandableContainer
                            ' True, showSetting places the row at y 0 whatever the index.
                            Dim pindex As Integer = 0
                            Me.showSetting(x, setting, controlNonExpander, pindex, True, False)
                            ' The panel height follows its contents plus 5 pixels of gap.
                            controlNonExpander.Height = controlNonExpander.PreferredSize.Height + 5

                            nonExpandables.Add(controlNonExpander)
                        End If
                    End If
                End If
            End If
        Next

        'get server settings. If successful then loadup the server settings too
        If _operation IsNot Nothing AndAlso ServerCommunication.IsConnected AndAlso Not serverParamsShown Then
            ' The flag is set before the request, so a failed fetch is not tried again for later
            ' sections in the same rebuild.
            serverParamsShown = True
            ' A RecoverableException while fetching just leaves the server rows off the screen.
            Try
                Dim serverParams = Settings.getServerParams(Me._operation.id).Values.ToList
                If serverParams IsNot Nothing AndAlso serverParams.Count > 0 Then
                    'get the server settings from the server
                    Dim serverParameters = getServerParameters(serverParams)

                    For Each key In serverParameters.Keys
                        Dim serverSetting = serverParameters(key)

                        Dim controlNonExpander As New Panel
                        controlNonExpander.Width = Me.SettingsPanel.Width - 23
                        controlNonExpander.AutoScroll = False
                        controlNonExpander.Margin = New Padding(0)

                        Dim pindex As Integer = 0
                        ' Passing True marks the Parameter as a server setting, so saveChanges
                        ' sends its edits to the server instead of local settings.
                        Me.showSetting(key, serverSetting, controlNonExpander, pindex, True, True)
                        controlNonExpander.Height = controlNonExpander.PreferredSize.Height + 5

                        nonExpandables.Add(controlNonExpander)
                    Next
                    Me._hasSections = True
                End If
            Catch ex As RecoverableException

            End Try
        End If

        ' Because server rows go into nonExpandables, the first section populated gets a header
        ' whenever the server block loads, even if none of its own parameters qualified.
        If expandables.Count > 0 Or nonExpandables.Count > 0 Then
            'add the section header to the screen
            Dim sectionLabel As String = Nothing
            ' Browsing all sections uses the section's label from Settings; a selected operation
            ' uses the operation's name instead.
            If _operation Is Nothing Then
                sectionLabel = Settings.getSettingsSectionLabel(section)
            Else
                sectionLabel = _operation.name
            End If
            Dim headerLabel As New System.Windows.Forms.Label
            ' 14-point bold in the label's existing font family; the height is the preferred
            ' height plus 20 pixels of padding.
            headerLabel.Font = New Drawing.Font(headerLabel.Font.FontFamily, 14, FontStyle.Bold)
            headerLabel.TextAlign = ContentAlignment.MiddleCenter
            headerLabel.ForeColor = DisplayDefaults.PrimaryColor
            headerLabel.AutoSize = False

            headerLabel.Size = New Drawing.Size(Me.SettingsPanel.Width - 23, headerLabel.PreferredHeight + 20)

            headerLabel.Text = sectionLabel
            Me.SettingsPanel.Controls.Add(headerLabel)

            For Each nonexpander As Panel In nonExpandables

                Me.SettingsPanel.Controls.Add(nonexpander)

            Next

            'add the expandables to screen
            For Each k As Licencing.OperationId In expandables.Keys
                ' Box height is 35 pixels per row plus 35 for the caption, which matches
                ' showSetting's y of index*35+30. For example, 3 rows sit at y 30, 65 and 100 in a
                ' 140 pixel box.
                expandables(k).Height = operationEdits(k) * 35 + 35 'for the caption
                Me.SettingsPanel.Controls.Add(expandables(k))
                ' collapseAll runs before each box's doExpandContract call and once more after the
                ' loop, so dependency-based hiding is applied to the boxes as they end up on
                ' screen.
                collapseAll()
                expandables(k).doExpandContract()
            Next
            collapseAll()

            ' A 5 pixel spacer and a 1 pixel rule in the primary colour close off the section.
            Dim spacer As New Panel
            spacer.AutoSize = False
            spacer.Height = 5
            Me.SettingsPanel.Controls.Add(spacer)

            ' add a separator
            Dim separator As New Panel
            separator.Width = Me.SettingsPanel.Width - 23
            separator.Height = 1
            separator.BackColor = DisplayDefaults.PrimaryColor
            Me.SettingsPanel.Controls.Add(separator)

            Me._hasSections = True

        End If

    End Sub

    ''' <summary>
    ''' Creates the label, entry control and optional browse button for one parameter inside
    ''' flowLayoutParent. It also wires the change handlers and increments parentIndex so the caller
    ''' can count rows.
    ''' </summary>
    Private Sub showSetting(ByVal key As String, ByVal setting As Settings.Parameter,
                                   ByRef flowLayoutParent As Control, ByRef parentIndex As Integer,
                                   ByVal nonExpandableContainer As Boolean, ByVal isServerSetting As Boolean)

        '10/11/2016 what is a global setting ? It is 
        ' - a "setting" which is NOT owned by an operation for which the user has a licence and
        ' - a setting which is OWNED by an operation for which the user does not -if he has a licence- use.

        If setting.confirmationParameterName IsNot Nothing Then
            ' Recorded so saveChanges can compare this row's text with the row of its confirmation
            ' parameter.
            confirmableParams.Add(setting)
        End If

        Dim entryControl As Control
        Dim useBrowseButton As Boolean = False

        ' Permitted values take priority over the parameter type: any parameter with a list
        ' becomes a fixed drop-down.
        If setting.permittedValues.Count > 0 Then
            entryControl = New ComboBox
            addOptions(CType(entryControl, ComboBox), setting.permittedValues.ToArray)

            'set the value
            setValue(CType(entryControl, ComboBox), setting.value)
        ElseIf setting.type = Settings.ParameterType.BOOL Then
            entryControl = New ComboBox
            ' The drop-down shows the GlobalText keys, but the stored value is lowercased and
            ' matched against Settings.TRUE_KEY or FALSE_KEY; any other value throws instead of
            ' showing an empty choice.
            Dim theValues As String() = {GlobalText.TRUE_KEY, GlobalText.FALSE_KEY}
            addOptions(CType(entryControl, ComboBox), theValues)

            'set the value
            If LCase(setting.value) = Settings.TRUE_KEY Then
                setValue(CType(entryControl, ComboBox), GlobalText.TRUE_KEY)
            ElseIf LCase(setting.value) = Settings.FALSE_KEY Then
                setValue(CType(entryControl, ComboBox), GlobalText.FALSE_KEY)
            Else
                Throw New Exception("Value " & setting.value & " is invalid")
            End If

        ElseIf setting.type = Settings.ParameterType.TICK Then
            entryControl = New CheckBox
            ' A tick box is checked only when the lowercased value equals Settings.TRUE_KEY;
            ' anything else leaves it unchecked.
            setValue(CType(entryControl, CheckBox), setting.value)

            entryControl.Margin = New Padding(0, 0, 0, 6)

        ElseIf setting.type = Settings.ParameterType.NUMBER Then
            entryControl = New TextBox
            ' numbersOnly is attached before the initial text is assigned, so the stored value
            ' also passes through it; setZero runs when focus leaves the box.
            AddHandler entryControl.TextChanged, AddressOf numbersOnly
            AddHandler entryControl.Leave, AddressOf setZero

            ' A NUMBER parameter must already hold a numeric value, or the form throws while
            ' building.
            If IsNumeric(setting.value) Then
                entryControl.Text = setting.value
            Else
                Throw New Exception("Value for setting " & setting.displayName & " should be numeric (structural error)")
            End If

        ElseIf setting.type = Settings.ParameterType.STR Or setting.type = Settings.ParameterType.FILE Or setting.type = Settings.ParameterType.FOLDER Or setting.type = Settings.ParameterType.HTML Or setting.type = Settings.ParameterType.DATE Then
            entryControl = New TextBox
            entryControl.Text = setting.value
            If setting.isEncrypted Then
                ' Encrypted values are masked with asterisks but still edited and saved as plain
                ' text in the box.
                CType(entryControl, TextBox).PasswordChar = "*"c
            End If
        Else
            Throw New FatalException("Unexpected parameter type for parameter present on screen (structural error?) - " & setting.displayName)
        End If

        ' FILE, FOLDER and HTML rows get a browse button. HTML boxes are also read-only, so their
        ' text changes only through the edit window.
        If setting.type = Settings.ParameterType.FILE Or setting.type = Settings.ParameterType.FOLDER Or setting.type = Settings.ParameterType.HTML Then
            useBrowseButton = True
        End If

        If setting.type = Settings.ParameterType.HTML Then
            CType(entryControl, TextBox).ReadOnly = True
            entryControl.Enabled = True
        Else
            entryControl.Enabled = True
        End If

        If useBrowseButton = True Then
            ' Entry width is half the parent less 60 with a button, or less 20 without. For a 500
            ' pixel parent: label 230 wide at x 10, entry at x 250 and 190 or 230 wide, button at
            ' x 450.
            entryControl.Size = New Size((flowLayoutParent.Width / 2) - 60, 30)
        Else
            entryControl.Size = New Size((flowLayoutParent.Width / 2) - 20, 30)
        End If
        ' Name holds the key, which is how collapseAll, saveChanges and the browse handlers find
        ' this control; Tag holds the Parameter that saveChanges reads.
        entryControl.Name = key
        entryControl.Tag = setting
        ' The flag is written onto the Parameter object itself each time the row is built.
        setting.isServerSetting = isServerSetting
        If entryControl.GetType Is GetType(TextBox) Then
            ' These handlers are attached only after the initial value is set above, so filling
            ' the form does not mark it as changed.
            AddHandler CType(entryControl, TextBox).TextChanged, AddressOf onchangeToForm
            ' updateLayout reruns collapseAll on every keystroke or selection, so dependent rows
            ' appear or disappear at once.
            AddHandler CType(entryControl, TextBox).TextChanged, AddressOf updateLayout
        ElseIf entryControl.GetType Is GetType(ComboBox) Then
            AddHandler CType(entryControl, ComboBox).SelectedValueChanged, AddressOf onchangeToForm
            AddHandler CType(entryControl, ComboBox).SelectedValueChanged, AddressOf updateLayout
        ElseIf entryControl.GetType Is GetType(CheckBox) Then
            AddHandler CType(entryControl, CheckBox).CheckedChanged, AddressOf onchangeToForm
            AddHandler CType(entryControl, CheckBox).CheckedChanged, AddressOf updateLayout
        End If

        Dim l As New Label
        l.Text = setting.displayName
        l.TextAlign = ContentAlignment.TopRight
        l.Size = New Size((flowLayoutParent.Width / 2) - 20, 30)

        ' Label and entry share the parameter description as a tooltip; both tooltips are kept for
        ' disposal on the next rebuild.
        Dim t As New ToolTip
        t.SetToolTip(l, setting.description)
        settingToolTips.Add(t)

        Dim t2 As New ToolTip
        t2.SetToolTip(entryControl, setting.description)
        settingToolTips.Add(t2)

        Dim y As Integer
        If nonExpandableContainer Then
            y = 0
        Else
            ' Rows in a box start at y 30 to leave room for the caption; the label sits 4 pixels
            ' lower so it lines up with the entry text.
            y = parentIndex * 35 + 30
        End If
        l.Location = New Point(10, y + 4)
        entryControl.Location = New Point(flowLayoutParent.Width / 2, y)


        flowLayoutParent.Controls.Add(l)
        flowLayoutParent.Controls.Add(entryControl)

        If useBrowseButton = True Then
            Dim b As New Button
            b.Location = New Point(flowLayoutParent.Width - 50, y)
            b.Size = New Size(30, 22)
            b.Text = GlobalText.SETTINGS_BROWSEBUTTON_TEXT
            ' The button name is a prefix plus the key. The browse handlers strip the prefix to
            ' find the TextBox among the button's siblings, so button and box must share a parent.
            b.Name = GlobalText.SETTINGS_BROWSEBUTTON_NAME_PREFIX & key
            b.Cursor = Cursors.Hand
            Dim t3 As New ToolTip
            t3.SetToolTip(b, setting.description)
            settingToolTips.Add(t3)

            flowLayoutParent.Controls.Add(b)
            Select Case setting.type
                Case Settings.ParameterType.FILE
                    AddHandler b.Click, AddressOf browseForFile
                Case Settings.ParameterType.FOLDER
                    AddHandler b.Click, AddressOf browseForFolder
                Case Settings.ParameterType.HTML
                    AddHandler b.Click, AddressOf useEditWindow
            End Select

        End If

        If setting.onchangeEvent IsNot Nothing Then
            ' The parameter's own handler, when it has one, is attached to TextChanged whatever
            ' the control type.
            AddHandler entryControl.TextChanged, CType(setting.onchangeEvent, EventHandler)
        End If

        ' ByRef increment, so the caller's counter ends up equal to the number of rows added.
        parentIndex = parentIndex + 1

    End Sub

    ''' <summary>
    ''' Marks the form as changed on any edit, which makes cancel ask for confirmation.
    ''' </summary>
    Private Sub onchangeToForm(ByVal sender As Object, ByVal e As EventArgs)
        Me.StatusLabel.Text = "*Changed*"
        StatusLabel.ForeColor = Color.Red
        Me._settingsChanged = True
        Me._changesPending = True
    End Sub

    Private Sub browseForFile(ByVal sender As Button, ByVal e As EventArgs)
        ' The key is recovered from the button name, and the TextBox is found by that key among
        ' the button's siblings; the Parameter comes from the registry.
        Dim paramName As String = Replace(sender.Name, GlobalText.SETTINGS_BROWSEBUTTON_NAME_PREFIX, String.Empty)

        Dim tb As TextBox = sender.Parent.Controls(paramName)
        Dim setting As Settings.Parameter = Settings.getParameter(paramName)

        Dim currentPath As String = tb.Text

        Dim vistaOpen As New OpenFileDialog

        ' Set filter options and filter index.
        If setting.browseFilter <> String.Empty Then
            vistaOpen.Filter = setting.browseFilter
            vistaOpen.FilterIndex = 2
        End If

        vistaOpen.RestoreDirectory = True
        vistaOpen.CheckPathExists = True

        ' An existing path is split into the starting folder and the suggested file name.
        If currentPath <> String.Empty Then
            vistaOpen.InitialDirectory = IO.Path.GetDirectoryName(currentPath)
            vistaOpen.FileName = IO.Path.GetFileName(currentPath)
        End If
        vistaOpen.Title = setting.displayName

        If vistaOpen.ShowDialog() = DialogResult.OK Then
            Dim file As String = vistaOpen.FileName
            ' Only a file that exists on disk replaces the box text.
            If IO.File.Exists(file) Then
                tb.Text = file
            End If
        End If

    End Sub

    Private Sub browseForFolder(ByVal sender As Button, ByVal e As EventArgs)

        Dim paramName As String = Replace(sender.Name, GlobalText.SETTINGS_BROWSEBUTTON_NAME_PREFIX, String.Empty)

        Dim tb As TextBox = sender.Parent.Controls(paramName)
        Dim setting As Settings.Parameter = Settings.getParameter(paramName)

        Dim currentPath As String = tb.Text

        Dim vistaOpen As New Ookii.Dialogs.VistaFolderBrowserDialog

        ' The folder dialog starts at the current text and uses the parameter's display name as
        ' its title.
        vistaOpen.SelectedPath = currentPath
        vistaOpen.Description = setting.displayName
        vistaOpen.UseDescriptionForTitle = True
        If vistaOpen.ShowDialog() = DialogResult.OK Then
            Dim dir As String = vistaOpen.SelectedPath
            ' Only a directory that exists replaces the box text.
            If System.IO.Directory.Exists(dir) Then
                tb.Text = dir
            End If
        End If

    End Sub

    Private Sub useEditWindow(ByVal sender As Button, ByVal e As EventArgs)
        Dim paramName As String = Replace(sender.Name, GlobalText.SETTINGS_BROWSEBUTTON_NAME_PREFIX, String.Empty)

        Dim tb As TextBox = sender.Parent.Controls(paramName)
        Dim setting As Settings.Parameter = Settings.getParameter(paramName)

        Dim currentVal As String = tb.Text
        ' The edit form is disposed by Using. The text is copied back only on OK, and since the
        ' box is read-only this is the only way to change an HTML value.
        Using frm As New FrmEditHtml
            frm.Text = "Edit " & setting.displayName

            frm.ContentTextBox.Text = currentVal
            If frm.ShowDialog = DialogResult.OK Then
                tb.Text = frm.ContentTextBox.Text
            End If
        End Using

    End Sub

    Private Sub addOptions(ByRef cb As ComboBox, ByVal items As String())
        cb.Items.AddRange(items)
    End Sub

    Private Sub setValue(ByRef t As CheckBox, ByVal value As String)
        If LCase(value) = Settings.TRUE_KEY Then
            t.Checked = True
        Else
            t.Checked = False
        End If
    End Sub

    Private Sub setValue(ByRef cb As ComboBox, ByVal value As String)
        ' Switching to DropDownList after setting the value limits the user to the listed items.
        cb.SelectedItem = value
        cb.DropDownStyle = ComboBoxStyle.DropDownList 'not editable
    End Sub

    ''' <summary>
    ''' Keeps a NUMBER box numeric. If the whole text is not numeric, exactly one bad character is
    ''' removed and the caret kept in place; otherwise the box is cleared with an error message.
    ''' </summary>
    Private Sub numbersOnly(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim tb As TextBox = CType(sender, TextBox)

        Dim newText As String = tb.Text

        Dim cursorPos As Integer = tb.SelectionStart

        If Not IsNumeric(newText) And newText <> String.Empty Then
            Dim invalidCount As Integer = 0
            Dim invalidIndex As Integer = 0
            Dim nonNumericCount As Integer = 0
            Dim nonNumericIndex As Integer = 0
            Dim c As Integer
            For c = 0 To newText.Length - 1 Step 1
                ' Single digits count as numeric. '.' and '-' count as non-numeric but not as
                ' invalid, so a lone stray letter is preferred for removal over a sign or point.
                If Not (IsNumeric(newText(c))) Then
                    nonNumericCount = nonNumericCount + 1
                    If nonNumericCount = 1 Then
                        nonNumericIndex = c
                    End If
                    If newText(c) <> "."c AndAlso newText(c) <> "-"c Then
                        invalidCount = invalidCount + 1
                        If invalidCount = 1 Then
                            invalidIndex = c
                        End If
                    End If
                End If
            Next
            ' Without exactly one invalid character, the count falls back to all non-numeric
            ' characters. For example, "-" has one and is stripped to empty, while "1.." has two
            ' and is cleared.
            If invalidCount <> 1 Then
                invalidCount = nonNumericCount
                invalidIndex = nonNumericIndex
            End If

            If invalidCount = 1 Then
                ' For example, typing 'a' after the 2 in "123" gives "12a3" with the caret at 3;
                ' the 'a' at index 2 is removed and the caret goes to 2. Writing Text raises
                ' TextChanged again, so this handler runs once more on the cleaned text.
                tb.Text = newText.Remove(invalidIndex, 1)
                If cursorPos = invalidIndex + 1 Then
                    tb.SelectionStart = cursorPos - 1
                Else
                    tb.SelectionStart = cursorPos
                End If
            Else
                ' Clearing also raises TextChanged, but empty text fails the guard, so nothing
                ' more happens.
                tb.Text = String.Empty
                MessageBox.Show("The text (" & newText & ") is invalid and has been cleared", GlobalText.APP_TITLE_FOR_DIALOGUE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End If

    End Sub

    ''' <summary>
    ''' When focus leaves a blank or whitespace-only box, it writes "0" (the Integer 0 converted to
    ''' text), so a NUMBER row is not saved blank.
    ''' </summary>
    Private Sub setZero(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim tb As TextBox = CType(sender, TextBox)

        Dim newText As String = tb.Text

        If Trim(tb.Text) = String.Empty Then
            tb.Text = 0
        End If
    End Sub

    ''' <summary>
    ''' Wraps collapseAll in suspended layout so the row moves are not redrawn one by one.
    ''' </summary>
    Private Sub updateLayout(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'things have been hidden in this group box as a result of an earlier change in this group-box so we need to re-jig it
        'or, things have become visible and re-jig needed 

        Me.SettingsPanel.SuspendLayout()
        collapseAll()
        Me.SettingsPanel.ResumeLayout()

    End Sub

    ''' <summary>
    ''' For each registry parameter that has dependencies, decides whether its row should show, then
    ''' resizes its container and shifts later rows by 35 pixels. It is safe to call repeatedly
    ''' because only rows whose state differs are touched.
    ''' </summary>
    Private Sub collapseAll()
        'loop thru master settings list
        'if the setting depends on other parameters, show or hide it according to their values

        For Each m As String In Settings.getParameters.Keys
            Dim s As Settings.Parameter = Settings.getParameters(m)
            If s.dependsOnParameterDictionary IsNot Nothing Then

                Dim isShown As Boolean = True
                ' Every dependency must pass; the first failure marks the row hidden and stops
                ' checking.
                For Each x As KeyValuePair(Of String, String) In s.dependsOnParameterDictionary
                    'find the value of the control this setting depends on

                    Dim compVal As String = Nothing
                    ' Searches only the direct children of each top-level Panel or
                    ' ExpandableGroupbox for an entry control named after the dependency key. A
                    ' tick box reports the GlobalText true or false key; if no control is found,
                    ' compVal stays Nothing.
                    For Each fpc As Control In SettingsPanel.Controls
                        If fpc.GetType Is GetType(Panel) Or fpc.GetType Is GetType(AdvantageControls.ExpandableGroupbox) Then
                            For Each c As Control In fpc.Controls

                                If Not (TypeOf c Is Label Or TypeOf c Is Button Or TypeOf c Is Panel) AndAlso x.Key = c.Name Then
                                    If TypeOf c Is CheckBox Then
                                        compVal = If(CType(c, CheckBox).Checked, GlobalText.TRUE_KEY, GlobalText.FALSE_KEY)
                                    Else
                                        compVal = c.Text
                                    End If
                                    Exit For
                                End If
                            Next
                            If compVal IsNot Nothing Then
                                Exit For
                            End If
                        End If
                    Next


                    ' For a value starting with the greater-or-equal marker, the number after its
                    ' first two characters is compared with CInt of the controlling value. For
                    ' example, marker plus "3" against a control reading "5" passes and skips the
                    ' exact-match test below.
                    If x.Value IsNot Nothing AndAlso x.Value.StartsWith(Settings.DEPENDS_ON_GREATER_OR_EQUAL_TO_NUMBER_OPERAND) Then
                        Dim operand As Integer = x.Value.Substring(2)

                        If CInt(compVal) >= operand Then
                            Continue For
                        Else
                            isShown = False
                            Exit For
                        End If
                    End If

                    ' Plain dependency values need an exact, case-sensitive match with the
                    ' controlling control's Text, or a tick box's true/false key. All dependencies must match for the setting to
                    ' show.
                    If x.Value <> compVal Then
                        'invalidate it
                        isShown = False
                        Exit For
                    End If
                Next

                Dim labelToHeightenOrShorten As Label

                ' A second scan finds the container that holds this parameter's entry control.
                For Each ctrl As Control In SettingsPanel.Controls
                    'count the controls getting pushed down
                    Dim pushTheseDown As Boolean = False
                    Dim pushChange As Integer = 0

                    If ctrl.GetType Is GetType(Panel) Or ctrl.GetType Is GetType(AdvantageControls.ExpandableGroupbox) Then 'meaning a non-expandable or expandable panel respectively
                        labelToHeightenOrShorten = Nothing
                        For Each c As Control In ctrl.Controls
                            If pushTheseDown = True Then

                                ' Every control after the toggled one in the container is shifted.
                                ' This relies on rows being added top to bottom, each label before
                                ' its entry control.
                                Dim p As Point = c.Location
                                p.Y = c.Location.Y + pushChange
                                c.Location = p

                            ElseIf TypeOf c Is Label Then
                                'pick it up
                                labelToHeightenOrShorten = c
                            ElseIf Not (TypeOf c Is Button Or TypeOf c Is Panel) AndAlso m = c.Name AndAlso c.Enabled <> isShown Then
                                ' Acts only when Enabled differs from the wanted state, so a row
                                ' already in the right state causes no move. The label met just
                                ' before is this row's label and is toggled with it.
                                c.Visible = isShown
                                c.Enabled = isShown
                                labelToHeightenOrShorten.Visible = isShown

                                ' Showing grows the container by 35 pixels and pushes later rows
                                ' down; hiding shrinks it and pulls them up.
                                If isShown = True Then
                                    pushChange = 35
                                    ctrl.Height = ctrl.Height + 35
                                Else
                                    pushChange = -35
                                    ctrl.Height = ctrl.Height - 35
                                End If

                                pushTheseDown = True
                            End If
                        Next
                    End If

                    ' Only the first container found holding the parameter is adjusted.
                    If pushTheseDown = True Then
                        Exit For
                    End If
                Next
            End If


        Next

    End Sub

    ''' <summary>
    ''' Save button handler. It keeps the dialog open on a confirmation mismatch or a server
    ''' failure; otherwise it writes local values, saves them, and pushes changed server values.
    ''' </summary>
    Private Sub saveChanges(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        'check that the confirmable parameters match their confirmation values
        For Each p As Settings.Parameter In confirmableParams
            ' Found recursively by name because the entry controls sit inside panels and boxes.
            Dim enteredValue As String = findControlRecursive(Me, p.key).Text
            Dim confirmationValue As String = findControlRecursive(Me, p.confirmationParameterName).Text
            If enteredValue <> confirmationValue Then
                MessageBox.Show("The values entered do not match their confirmation values.", "Confirm Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' Clearing DialogResult stops this click from closing the dialog.
                Me.DialogResult = DialogResult.None
                Exit Sub
            End If
        Next

        Dim serverChanges As Dictionary(Of String, Settings.Parameter) = Nothing
        Dim serverOldValues As New Dictionary(Of String, String)
        ' Reads every entry control in the top-level panels and boxes, including rows hidden by
        ' collapseAll, and takes its Parameter from Tag.
        For Each fpc As Control In SettingsPanel.Controls
            If fpc.GetType Is GetType(Panel) Or fpc.GetType Is GetType(AdvantageControls.ExpandableGroupbox) Then
                For Each c As Control In fpc.Controls
                    If Not (TypeOf c Is Label Or TypeOf c Is Button Or TypeOf c Is Panel) Then
                        Dim setting As Settings.Parameter = CType(c.Tag, Settings.Parameter)
                        If setting.isServerSetting Then
                            ' For server rows the new text goes straight into the Parameter, and
                            ' the old value is kept in serverOldValues so a failed update can
                            ' restore it.
                            If setting.value <> c.Text Then
                                serverOldValues(setting.key) = setting.value
                                setting.value = c.Text
                                If serverChanges Is Nothing Then
                                    serverChanges = New Dictionary(Of String, Settings.Parameter)
                                End If
                                serverChanges.Add(setting.key, setting)
                            End If
                        Else
                            ' Local rows are compared with the stored value and written through
                            ' Settings.setValue only when they differ.
                            Dim oldValue As String = Settings.getValue(c.Name)
                            If TypeOf c Is CheckBox Then
                                ' A tick box's Text is set to the true or false key, so its stored
                                ' value takes the same form that collapseAll compares against.
                                c.Text = If(CType(c, CheckBox).Checked, GlobalText.TRUE_KEY, GlobalText.FALSE_KEY)
                            End If
                            If oldValue <> c.Text Then
                                Settings.setValue(c.Name, c.Text)
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' Local settings are written before the server update. If the server update fails, the
        ' server values are restored and the status does not read Saved.
        Settings.saveSettings()
        If serverChanges IsNot Nothing Then
            Try
                updateServerSettings(serverChanges)
            Catch ex As RecoverableException
                For Each k As String In serverChanges.Keys
                    serverChanges(k).value = serverOldValues(k)
                Next
                ' A RecoverableException with an empty message shows no dialog.
                If ex.Message <> String.Empty Then MessageBox.Show(ex.Message, GlobalText.APP_TITLE_FOR_DIALOGUE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.DialogResult = DialogResult.None
                Exit Sub
            End Try
        End If

        ' Saved status; _changesPending is cleared so cancel no longer asks before closing.
        Me.StatusLabel.Text = "*Saved*"
        Me.StatusLabel.ForeColor = Color.Green
        Me._settingsSaved = True
        Me._changesPending = False
    End Sub

    ''' <summary>
    ''' Depth-first search by control name. It tests the parent itself, then each child's name
    ''' before going into that child, so the first match in that order wins; it returns Nothing when
    ''' nothing matches or parent is Nothing.
    ''' </summary>
    Public Shared Function findControlRecursive(ByVal parent As Control, ByVal controlName As String) As Control
        If parent Is Nothing Then
            Return Nothing
        ElseIf parent.Name = controlName Then
            Return parent
        Else
            For Each c As Control In parent.Controls
                If c.Name = controlName Then
                    Return c
                End If
                Dim found As Control = findControlRecursive(c, controlName)
                If found IsNot Nothing Then
                    Return found
                End If
            Next
            Return Nothing
        End If
    End Function

    Private Sub cancel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' Asks only when changes are pending. No keeps the dialog open; Yes, or no pending
        ' changes, closes with Cancel without writing anything.
        If _changesPending = True AndAlso MessageBox.Show(GlobalText.CONFIRM_CANCEL_SETTINGS, GlobalText.APP_TITLE_FOR_DIALOGUE, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub saveAsProfile(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveProfileButton.Click
        'save as show file dialog
        Try
            ' showFilePicker throws a RecoverableException when the dialog is cancelled, and the
            ' empty Catch turns that into a silent no-op.
            Settings.saveProfile(showFilePicker(GlobalText.SAVE_AS_SETTINGS, False))
        Catch ex As RecoverableException

        End Try

    End Sub

    Private Sub restoreFromProfile(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadProfileButton.Click
        'open file into settings file and load form passing the section
        Try
            ' The profile is loaded, persisted, then the rows are rebuilt with the last
            ' PopulateSections arguments. The flags are reset because the screen now matches what
            ' is stored.
            Settings.loadProfile(showFilePicker(GlobalText.RESTORE_SETTINGS, True))
            Settings.saveSettings()

            Me.PopulateSections(_sectionToShow, _programTab, _operation)
            Me.StatusLabel.Text = String.Empty
            Me._settingsChanged = False
            Me._changesPending = False
        Catch ex As RecoverableException

        End Try

    End Sub

    ''' <summary>
    ''' Shows an open or save dialog for profile files and returns the chosen path, or throws a
    ''' message-less RecoverableException when the user does not press OK.
    ''' </summary>
    Private Function showFilePicker(ByVal title As String, ByVal openDialog As Boolean) As String
        Dim picker As FileDialog

        If openDialog Then
            picker = New OpenFileDialog()
        Else
            picker = New SaveFileDialog()
        End If
        picker.Filter = GlobalText.PROFILE_SETTINGS_DIALOG_FILTERS
        picker.FilterIndex = 2
        picker.RestoreDirectory = True
        ' An existing path is required only when opening; a save may name a new file.
        picker.CheckPathExists = openDialog

        picker.Title = title

        If picker.ShowDialog() = DialogResult.OK Then
            Return picker.FileName
        End If

        Throw New RecoverableException()

    End Function

    Private Function getServerParameters(ByVal serverParams As List(Of Settings.ServerParameter)) As Dictionary(Of String, Settings.Parameter)
        ' Thin pass-through to Settings, returning the server parameters keyed by name for
        ' populate to lay out.
        Return Settings.getServerParameters(serverParams)
    End Function


    Private Sub updateServerParameters(params As Dictionary(Of String, Settings.Parameter))
        ' Builds an update-parameters request carrying only the changed server parameters.
        Dim m As New TransportClasses.GeneralRequestMessage
        m.command = ClientServerOps.UPDATE_PARAMETERS
        m.serverSettingsToUpdate = params


        ' A wait cursor is shown while the request runs and reset to the arrow afterwards.
        Cursor.Current = Cursors.WaitCursor
        Dim sm As New ServerCommunication.ServerMessage(Of TransportClasses.GeneralResponseMessage)(m)
        Dim r As TransportClasses.GeneralResponseMessage = sm.sendWithErrorHandler(True)
        Cursor.Current = Cursors.Arrow

        ' A failed update becomes a RecoverableException, which is passed back to saveChanges.
        If r.operationSucceeded = False Then
            Throw New RecoverableException(GlobalText.ERROR_SERVER_CONN & r.message)
        End If

    End Sub

    ''' <summary>
    ''' Sends server changes only when connected and there is at least one change. Changes made
    ''' while disconnected raise a RecoverableException, which makes saveChanges roll them back.
    ''' </summary>
    Private Sub updateServerSettings(e As Dictionary(Of String, Settings.Parameter))
        If ServerCommunication.IsConnected Then
            Try
                If e IsNot Nothing AndAlso e.Count > 0 Then
                    Me.updateServerParameters(e)
                End If
            Catch ex As RecoverableException
                Throw
            End Try
        ElseIf e IsNot Nothing AndAlso e.Count > 0 Then
            Throw New RecoverableException(GlobalText.ERROR_SERVER_CONN)
        End If

    End Sub

End Class
