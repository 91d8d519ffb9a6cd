' A combo box that refuses typed text not matching a list item when it is validated, and offers
' generic methods to refill its list. Autocomplete suggests list items while typing, and
' validation either snaps the text to a matching item or clears it and keeps focus.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Generic

Public Class AdvantageDropdown
    Inherits ComboBox

    Sub New()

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

    Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)
        ' The check only applies when the list has items, so an empty list accepts any text.
        If RestrictContentToListItems AndAlso Items.Count > 0 Then
            ' FindString returns the first item starting with the text, ignoring case. With items
            ' "Apple" and "Apricot", typing "ap" selects index 0.
            Dim index As Integer = FindString(text)
            If index > -1 Then   'If the item whose text matches what you entered is on the list
                SelectedIndex = index 'Then set the index to that item
            Else
                'Otherwise cancel validation and clear the text

                e.Cancel = True
                ' Cancelling keeps focus here, and the cleared text makes the user pick again.
                Me.Text = String.Empty
                Beep()
            End If
        End If

        MyBase.OnValidating(e)
    End Sub


    Public Overloads Sub populate(Of T)(items As IEnumerable(Of T), Optional ByRef setIndexToFirst As Boolean = False, Optional updateTo As T = Nothing)


        ' A null source leaves the current list and text untouched.
        If items Is Nothing Then
            Return
        End If


        Try
            BeginUpdate()
            ' The typed text is cleared together with the old items, so no stale text remains
            ' after refilling.
            ResetText()
            Me.Items.Clear()

            For Each item In items
                Me.Items.Add(item)


            Next


            If setIndexToFirst AndAlso Me.Items.Count > 0 Then
                SelectedItem = Me.Items.Item(0)
            End If

            ' This runs after the first-item choice, so an explicit updateTo overrides it.
            If updateTo IsNot Nothing Then
                SelectedItem = updateTo
            End If

        Finally
            ' The Finally block makes sure repainting resumes even if adding an item throws.
            EndUpdate()


        End Try
    End Sub


    ''' <summary>
    ''' Refills without selecting the first item, then selects startingValue.
    ''' </summary>
    Public Overloads Sub populate(Of T)(items As IEnumerable(Of T), startingValue As T)
        populate(Of T)(items, False)
        SelectedItem = startingValue
    End Sub

End Class
