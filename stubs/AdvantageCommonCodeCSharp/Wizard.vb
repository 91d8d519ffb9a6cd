' Stand-in for the Controls.Wizard control of the maker's C# library: a page host with a header,
' Back / Next (Finish on the last page) / Cancel buttons and the page-switch events.
Imports System.ComponentModel

Namespace Controls

    Public Enum WizardPageStyle
        Standard
        Welcome
        Finish
    End Enum

    Public Class WizardPage
        Inherits Panel

        Private _title As String = String.Empty
        Private _description As String = String.Empty

        Public Property Style As WizardPageStyle = WizardPageStyle.Standard

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                _title = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                _description = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property

        ' Welcome and Finish pages draw their own title and description beside the wizard's image.
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Style = WizardPageStyle.Standard Then Return
            Dim left As Integer = 8
            Dim w As Wizard = TryCast(Parent, Wizard)
            If w IsNot Nothing AndAlso w.WelcomeImage IsNot Nothing Then
                e.Graphics.DrawImage(w.WelcomeImage, 0, 0, w.WelcomeImage.Width, Height)
                left = w.WelcomeImage.Width + 8
            End If
            Using f As New Font(Font.FontFamily, 12, FontStyle.Bold)
                e.Graphics.DrawString(_title, f, Brushes.Black, New RectangleF(left, 16, Width - left - 8, 48))
            End Using
            e.Graphics.DrawString(_description, Font, Brushes.Black, New RectangleF(left, 72, Width - left - 8, Height - 80))
        End Sub

    End Class

    Public Class Wizard
        Inherits UserControl

        Public Class BeforeSwitchPagesEventArgs
            Inherits EventArgs
            Public Sub New(oldIndex As Integer, newIndex As Integer)
                Me.OldIndex = oldIndex
                Me.NewIndex = newIndex
            End Sub
            Public ReadOnly Property OldIndex As Integer
            Public Property NewIndex As Integer
            Public Property Cancel As Boolean
        End Class

        Public Class AfterSwitchPagesEventArgs
            Inherits EventArgs
            Public Sub New(oldIndex As Integer, newIndex As Integer)
                Me.OldIndex = oldIndex
                Me.NewIndex = newIndex
            End Sub
            Public ReadOnly Property OldIndex As Integer
            Public ReadOnly Property NewIndex As Integer
        End Class

        Public Class WizardPagesCollection
            Inherits System.Collections.ObjectModel.Collection(Of WizardPage)
            Private ReadOnly _owner As Wizard
            Friend Sub New(owner As Wizard)
                _owner = owner
            End Sub
            Public Sub AddRange(pages As WizardPage())
                For Each p As WizardPage In pages
                    Add(p)
                Next
            End Sub
            Protected Overrides Sub RemoveItem(index As Integer)
                Dim p As WizardPage = Me(index)
                MyBase.RemoveItem(index)
                _owner.PageRemoved(p, index)
            End Sub
        End Class

        Public Event BeforeSwitchPages(sender As Object, e As BeforeSwitchPagesEventArgs)
        Public Event AfterSwitchPages(sender As Object, e As AfterSwitchPagesEventArgs)

        Private Const HeaderHeight As Integer = 64
        Private Const ButtonBarHeight As Integer = 48
        Private ReadOnly _pages As WizardPagesCollection
        Private ReadOnly _backButton As New Button With {.Text = "< &Back", .Size = New Size(75, 23)}
        Private ReadOnly _nextButton As New Button With {.Text = "&Next >", .Size = New Size(75, 23)}
        Private ReadOnly _cancelButton As New Button With {.Text = "Cancel", .Size = New Size(75, 23)}
        Private _selectedIndex As Integer = -1

        Public Sub New()
            _pages = New WizardPagesCollection(Me)
            Dock = DockStyle.Fill
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
            Controls.AddRange(New Control() {_backButton, _nextButton, _cancelButton})
            AddHandler _backButton.Click, Sub() Back()
            AddHandler _nextButton.Click, Sub() [Next]()
            AddHandler _cancelButton.Click, Sub() Cancel()
        End Sub

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Pages As WizardPagesCollection
            Get
                Return _pages
            End Get
        End Property

        Public Property HeaderImage As Image
        Public Property WelcomeImage As Image

        Public Property NextEnabled As Boolean
            Get
                Return _nextButton.Enabled
            End Get
            Set(value As Boolean)
                _nextButton.Enabled = value
            End Set
        End Property

        Public Property BackEnabled As Boolean
            Get
                Return _backButton.Enabled
            End Get
            Set(value As Boolean)
                _backButton.Enabled = value
            End Set
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedPage As WizardPage
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _pages.Count Then Return Nothing
                Return _pages(_selectedIndex)
            End Get
        End Property

        ''' <summary>Moves to the next page, or ends the wizard with OK on the last page.</summary>
        Public Sub [Next]()
            If _selectedIndex >= _pages.Count - 1 Then
                Close(DialogResult.OK)
            Else
                SwitchTo(_selectedIndex + 1)
            End If
        End Sub

        Public Sub Back()
            If _selectedIndex > 0 Then SwitchTo(_selectedIndex - 1)
        End Sub

        Public Sub Cancel()
            Close(DialogResult.Cancel)
        End Sub

        Private Sub Close(result As DialogResult)
            Dim f As Form = FindForm()
            If f IsNot Nothing Then f.DialogResult = result
        End Sub

        ''' <summary>Raises BeforeSwitchPages, which may cancel the move or change its target, then shows the page.</summary>
        Private Sub SwitchTo(newIndex As Integer)
            Dim before As New BeforeSwitchPagesEventArgs(_selectedIndex, newIndex)
            RaiseEvent BeforeSwitchPages(Me, before)
            If before.Cancel Then Return
            Dim target As Integer = Math.Max(0, Math.Min(before.NewIndex, _pages.Count - 1))
            Dim oldIndex As Integer = _selectedIndex
            ShowPage(target)
            RaiseEvent AfterSwitchPages(Me, New AfterSwitchPagesEventArgs(oldIndex, target))
        End Sub

        Private Sub ShowPage(index As Integer)
            _selectedIndex = index
            For i As Integer = 0 To _pages.Count - 1
                Dim p As WizardPage = _pages(i)
                If p.Parent IsNot Me Then Controls.Add(p)
                If i = index Then
                    If p.Style = WizardPageStyle.Standard Then
                        p.Bounds = New Rectangle(0, HeaderHeight, Width, Height - HeaderHeight - ButtonBarHeight)
                    Else
                        p.Bounds = New Rectangle(0, 0, Width, Height - ButtonBarHeight)
                    End If
                    p.Visible = True
                    p.BringToFront()
                Else
                    p.Visible = False
                End If
            Next
            _backButton.Enabled = index > 0
            _nextButton.Text = If(index = _pages.Count - 1, "&Finish", "&Next >")
            _nextButton.Enabled = True
            LayoutButtons()
            Invalidate()
        End Sub

        Friend Sub PageRemoved(p As WizardPage, index As Integer)
            Controls.Remove(p)
            If _selectedIndex >= 0 AndAlso index <= _selectedIndex Then _selectedIndex = Math.Max(0, _selectedIndex - 1)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If _pages.Count > 0 AndAlso _selectedIndex < 0 Then ShowPage(0)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            If _selectedIndex >= 0 Then ShowPage(_selectedIndex) Else LayoutButtons()
        End Sub

        Private Sub LayoutButtons()
            Dim y As Integer = Height - ButtonBarHeight + (ButtonBarHeight - 23) \ 2
            _cancelButton.Location = New Point(Width - 87, y)
            _nextButton.Location = New Point(Width - 174, y)
            _backButton.Location = New Point(Width - 252, y)
        End Sub

        ' The header shows the current standard page's title and description.
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.DrawLine(SystemPens.ControlDark, 0, Height - ButtonBarHeight, Width, Height - ButtonBarHeight)
            Dim p As WizardPage = SelectedPage
            If p Is Nothing OrElse p.Style <> WizardPageStyle.Standard Then Return
            e.Graphics.FillRectangle(Brushes.White, 0, 0, Width, HeaderHeight)
            If HeaderImage IsNot Nothing Then e.Graphics.DrawImage(HeaderImage, Width - HeaderImage.Width - 4, 4)
            Using f As New Font(Font, FontStyle.Bold)
                e.Graphics.DrawString(p.Title, f, Brushes.Black, 12, 10)
            End Using
            e.Graphics.DrawString(p.Description, Font, Brushes.Black, New RectangleF(24, 28, Width - 100, HeaderHeight - 28))
            e.Graphics.DrawLine(SystemPens.ControlDark, 0, HeaderHeight - 1, Width, HeaderHeight - 1)
        End Sub

    End Class

End Namespace
