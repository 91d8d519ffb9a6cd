Imports System.Windows.Forms
Imports System.ComponentModel

Public Class AdvantageDataGridViewDropdown
    Inherits DataGridViewComboBoxEditingControl

    Sub New()
        MyBase.New()
        Me.RestrictContentToListItems = True
        Me.DropDownStyle = ComboBoxStyle.DropDown
        Me.AutoCompleteSource = AutoCompleteSource.ListItems
        Me.AutoCompleteMode = AutoCompleteMode.SuggestAppend
    End Sub

    Private _restrictContentToListItems As Boolean

    Public Property RestrictContentToListItems As Boolean
        Get
            Return Me._restrictContentToListItems
        End Get
        Set(ByVal value As Boolean)
            Me._restrictContentToListItems = value
        End Set
    End Property

    ''' <summary>
    ''' The check runs only when restricted and the list has items; with an empty list, any typed
    ''' text stands.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)
        If Me.RestrictContentToListItems AndAlso Me.Items.Count > 0 Then
            ' FindString matches a prefix and ignores case, so typing "ab" selects "Abc".
            Dim index As Integer = Me.FindString(Me.Text)
            If index > -1 Then   'If the item whose text matches what you entered is on the list
                Me.SelectedIndex = index 'Then set the index to that item
            Else
                'Otherwise cancel validation and clear the text
                e.Cancel = True
                Me.Text = String.Empty
                Beep()
            End If
        End If

        MyBase.OnValidating(e)
    End Sub


End Class
