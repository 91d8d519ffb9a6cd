' Runs a registration dialog that collects name, email and password details for a product licence.
' Create builds the form, sets its title and decides from the product code whether the name fields
' (mPwd) and password fields (mAllowCreate) apply. SetUpForm then uses those flags to work out the
' window heights and prefills the fields from Licence.getUser. The two radio handlers switch
' between a taller new-account layout and a shorter existing-account layout, moving controls and
' re-locking the window size each time. OkButton_Click validates through registerAccount only when
' a new account is chosen, then requires an email containing "@" before closing with OK.
Imports System.Text.RegularExpressions
Imports Licencing

Public Class FrmRegisterApplication
    Inherits AdvantageControls.FrmAdvantageBaseForm

    ''' <summary>
    ''' The constructor is private, so instances come only from Create, which sets the flags before
    ''' SetUpForm reads them.
    ''' </summary>
    Private Sub New()
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' mPwd and mAllowCreate control the visibility of the name fields and password fields. The two
    ''' heights are filled in by SetUpForm and reused by the radio handlers.
    ''' </summary>
    Private mPwd As Boolean = False
    Private mAllowCreate As Boolean = False
    Private mFullHeight As Integer = 0
    Private mHeightNoPwd As Integer = 0

    Friend Shared Function Create( _
                                     ByVal pProduct As String, _
                                     ByVal pPromptText As String, _
                                     ByVal pCancelText As String, _
                                     ByVal pSkinned As Boolean _
                                     ) As FrmRegisterApplication

        Dim RetVal = New FrmRegisterApplication()
        If pSkinned = True Then
            RetVal.Text = "Registration for " & Licence.getProductName(pProduct)
            RetVal.BackColor = Color.White
        Else
            RetVal.Text = "Register " & Licence.getProductName(pProduct)
        End If

        RetVal.mPwd = False
        RetVal.mAllowCreate = False

        ' For "ADVECOMMON" both flags stay False, which hides the name and password fields. Any
        ' other product turns both flags on and sets the icon.
        If pProduct <> "ADVECOMMON" Then

            RetVal.Icon = Resources2.GetIcon()
            RetVal.mPwd = True
            RetVal.mAllowCreate = True
        End If

        RetVal.IntroLabel.Text = pPromptText

        RetVal.CancelButton.Text = pCancelText
        ' SetUpForm must run last, because it reads mPwd and mAllowCreate to size and populate the
        ' form.
        RetVal.SetUpForm(pSkinned)

        Return RetVal
    End Function

    Private Sub SetUpForm(ByVal pSkinned As Boolean)


        If mPwd = True Then
            FirstNameStarLabel.Visible = True
            FirstNameBox.Visible = True
            SurnameStarLabel.Visible = True
            SurnameBox.Visible = True
        Else

            FirstNameStarLabel.Visible = False
            FirstNameBox.Visible = False
            SurnameStarLabel.Visible = False
            SurnameBox.Visible = False
        End If

        ' Worked heights: with both flags True, mFullHeight goes 324 then 388, and mHeightNoPwd is
        ' 260. With both flags False, mFullHeight is 260 and mHeightNoPwd goes 196 then 228.
        If mAllowCreate = True Then
            mFullHeight = 324

            PasswordLabel.Visible = True
            ConfirmPasswordLabel.Visible = True
            PasswordBox.Visible = True
            PasswordConfirmBox.Visible = True
        Else

            PasswordLabel.Visible = False
            ConfirmPasswordLabel.Visible = False
            PasswordBox.Visible = False
            PasswordConfirmBox.Visible = False

            mFullHeight = 260
        End If

        ' mHeightNoPwd is the existing-account height. Its 64 presumably covers the two rows that
        ' layout hides.
        mHeightNoPwd = mFullHeight - 64

        If mPwd = True Then
            mFullHeight += 64
        End If

        If mAllowCreate = False Then
            mHeightNoPwd += 32
        End If

        Me.Height = mFullHeight

        FirstNameBox.Text = Licence.getUser.billingFirstnames
        SurnameBox.Text = Licence.getUser.billingSurname
        EmailBox.Text = Licence.getUser.emailAddress
        ' The confirm box starts with the same address, so the match check in registerAccount
        ' passes unless one of the two boxes is edited.
        ConfirmEmailBox.Text = Licence.getUser().emailAddress
        PasswordBox.Text = Licence.getUser().password
        ' The confirm password starts empty, so a new account with password fields must retype the
        ' password before registerAccount accepts it.
        PasswordConfirmBox.Text = String.Empty

        ' Both fonts come from NewAccountRadio's font and differ only in style. The chosen option
        ' is shown in bold.
        NewAccountRadio.Font = Me.getFont(NewAccountRadio, FontStyle.Bold)
        ExistingAccountRadio.Font = Me.getFont(NewAccountRadio, FontStyle.Regular)

        ' Skinned forms force the existing-account path and hide the radios. Setting Checked
        ' raises ExistingAccountRadio_CheckedChanged only if the value actually changes.
        If pSkinned Then
            ExistingAccountRadio.Checked = True
            NewAccountRadio.Visible = False
            ExistingAccountRadio.Visible = False
            Me.NoteLabel.Text = "You must register additional admin users even if yor licence has been transfered."

            Me.NoteLabel.Visible = True
        Else
            ' This call applies the new-account layout directly, whichever radio is currently
            ' checked.
            Me.NewAccountRadio_CheckedChanged(Nothing, Nothing)
        End If

        ' Equal minimum and maximum sizes stop the user from resizing the window.
        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size


    End Sub

    ''' <summary>
    ''' Labels use Top and boxes use Top2, three pixels higher. Rows are 32 apart and shifted 64
    ''' down when the name rows are present. For example, with mPwd True the email label sits at
    ''' 170, the confirm email label at 202, the password label at 234 and the confirm password
    ''' label at 266.
    ''' </summary>
    Private Sub NewAccountRadio_CheckedChanged(sender As Object, e As EventArgs) Handles NewAccountRadio.CheckedChanged

        Me.ShowNotInUse(True)
        Dim Top As Integer = 106
        Dim Top2 As Integer = 103

        If mPwd = True Then
            Top += 64
            Top2 += 64
        End If


        Me.EmailLabel.Top = Top

        Me.EmailBox.Top = Top2

        Top += 32
        Top2 += 32

        Me.ConfirmEmailLabel.Top = Top

        Me.ConfirmEmailBox.Top = Top2

        Top += 32
        Top2 += 32

        Me.PasswordLabel.Top = Top

        Me.PasswordBox.Top = Top2

        Top += 32
        Top2 += 32

        Me.ConfirmPasswordLabel.Top = Top

        Me.PasswordConfirmBox.Top = Top2

        ' The size locks are cleared first because bounds equal to the old size would clamp the
        ' new Height. They are set again afterwards.
        Me.MinimumSize = New Size(0, 0)
        Me.MaximumSize = New Size(0, 0)

        Me.Height = mFullHeight

        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size

        Me.NewAccountRadio.Font = Me.getFont(NewAccountRadio, FontStyle.Bold)
        Me.ExistingAccountRadio.Font = Me.getFont(NewAccountRadio, FontStyle.Regular)

    End Sub

    ''' <summary>
    ''' With the name and confirm rows hidden, only the email and password rows remain, at fixed
    ''' positions just below the intro.
    ''' </summary>
    Private Sub ExistingAccountRadio_CheckedChanged(sender As Object, e As EventArgs) Handles ExistingAccountRadio.CheckedChanged
        Me.ShowNotInUse(False)


        Me.EmailLabel.Top = 106
        Me.EmailBox.Top = 103

        Me.PasswordLabel.Top = 138


        Me.PasswordBox.Top = 135




        Me.MinimumSize = New Size(0, 0)
        Me.MaximumSize = New Size(0, 0)

        Me.Height = mHeightNoPwd

        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size

        Me.NewAccountRadio.Font = Me.getFont(NewAccountRadio, FontStyle.Regular)
        Me.ExistingAccountRadio.Font = Me.getFont(NewAccountRadio, FontStyle.Bold)


    End Sub

    ''' <summary>
    ''' This first sets the new-account-only fields from pShow. The flags then override it, so
    ''' fields the product does not use stay hidden whichever mode is chosen.
    ''' </summary>
    Private Sub ShowNotInUse(ByVal pShow As Boolean)


        Me.FirstNameLabel.Visible = pShow
        Me.FirstNameStarLabel.Visible = pShow
        Me.FirstNameBox.Visible = pShow


        Me.SurnameLabel.Visible = pShow
        Me.SurnameStarLabel.Visible = pShow
        Me.SurnameBox.Visible = pShow

        Me.ConfirmEmailLabel.Visible = pShow
        Me.ConfirmEmailBox.Visible = pShow


        Me.ConfirmPasswordLabel.Visible = pShow
        Me.PasswordConfirmBox.Visible = pShow

        If mPwd = False Then
            Me.FirstNameLabel.Visible = False
            Me.FirstNameStarLabel.Visible = False
            Me.FirstNameBox.Visible = False
            Me.SurnameLabel.Visible = False
            Me.SurnameStarLabel.Visible = False
            Me.SurnameBox.Visible = False

        End If
        If mAllowCreate = False Then
            Me.PasswordLabel.Visible = False
            Me.PasswordBox.Visible = False
            Me.ConfirmPasswordLabel.Visible = False
            Me.PasswordConfirmBox.Visible = False

        End If


    End Sub

    ''' <summary>
    ''' Builds a new Font with the control's family and size but the requested style.
    ''' </summary>
    Private Function getFont(ByRef txt As Control, ByVal pStyleIn As FontStyle) As Font

        Dim baseFont = txt.Font
        Return New Font(baseFont.FontFamily, baseFont.Size, pStyleIn)


    End Function

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click

        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click


        ' Trimmed values are written back, so the later checks and the caller see them. The
        ' password fields are not trimmed.
        Me.FirstNameBox.Text = Me.FirstNameBox.Text.Trim()

        Me.SurnameBox.Text = Me.SurnameBox.Text.Trim()
        Me.EmailBox.Text = Me.EmailBox.Text.Trim()
        Me.ConfirmEmailBox.Text = Me.ConfirmEmailBox.Text.Trim()

        ' registerAccount has already shown a message before it throws RecoverableException.
        ' Returning here keeps the dialog open so the user can correct the entry.
        If Me.NewAccountRadio.Checked = True Then

            Try
                Me.registerAccount()
            Catch ex As RecoverableException
                Return
            End Try

        End If

        ' This check applies in both modes. For example, "name.example" is rejected because it has
        ' no "@".
        If EmailBox.Text = String.Empty _
            Or EmailBox.Text.Contains("@") = False Then
            MessageBox.Show("Please enter your email address to which the licence will be sent", "Invalid", MessageBoxButtons.OK, MessageBoxIcon.Error)
            EmailBox.Focus()
        Else
            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        End If

    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure. Name checks apply only with mPwd, and
    ''' password checks only with mAllowCreate.
    ''' </summary>
    Private Sub registerAccount()

        If mPwd = True Then

            If FirstNameBox.Text = String.Empty Then

                MessageBox.Show("You must enter your first name in the first name field.", "Rejected", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.FirstNameBox.Focus()
                Throw New RecoverableException()

            ElseIf SurnameBox.Text = String.Empty Then

                MessageBox.Show("You must enter your surname in the surname field.", "Rejected", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.SurnameBox.Focus()
                Throw New RecoverableException()

            End If

        End If

        If Me.EmailBox.Text <> Me.ConfirmEmailBox.Text Then

            MessageBox.Show("Your two email addresses do not match.", "Rejected", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New RecoverableException()

        End If

        If mAllowCreate = True Then

            ' If lower-casing changes nothing there is no upper-case letter. For example, "abc1!"
            ' fails this test and "Abc1!" passes it.
            If Me.PasswordBox.Text.ToLower = Me.PasswordBox.Text Then

                MessageBox.Show("Your password must include an upper case character")
                Throw New RecoverableException()

            End If

            ' The password must contain at least one digit or one of the listed symbols anywhere
            ' in it.
            Dim regex As New Regex("[\d\/_\-\?\!£$%^&*(){}\+\@\:\~\#]")

            If regex.IsMatch(Me.PasswordBox.Text) = False Then

                MessageBox.Show("Your password must contain at lease one number (0-9), an obscure character or sign (/ _ - ? ! £ $ % ^ & * ( ) { } + @ : ~ #)")
                Throw New RecoverableException()

            End If

            If Me.PasswordBox.Text <> Me.PasswordConfirmBox.Text Then

                MessageBox.Show("The passwords in your password fields do not match")
                Throw New RecoverableException()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Every edit to the email re-enables the password box.
    ''' </summary>
    Private Sub EmailBox_TextChanged(sender As Object, e As EventArgs) Handles EmailBox.TextChanged
        Me.PasswordBox.Enabled = True
    End Sub

End Class
