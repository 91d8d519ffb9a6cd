''' <summary>
''' Builds three controls on their own and checks them. The header panel is added to a form, and its
''' picture is docked on the right. The date picker takes DateTime.MinValue as its empty value and
''' then a leap day. The groupbox is toggled twice by doExpandContract.
''' </summary>
Public Class ControlsTests

    <Fact>
    Public Sub HeaderPanelDocksAtTheTopWithTheLogoOnTheRight()
        Using form As New FrmAdvantageBaseForm()
            Dim header As New AdvantageHeaderPanel()
            form.Controls.Add(header)
            Assert.Equal(DockStyle.Top, header.Dock)
            Dim logo = Assert.IsType(Of PictureBox)(header.Controls(0))
            Assert.Equal(DockStyle.Right, logo.Dock)
            Assert.NotNull(logo.Image)
        End Using
    End Sub

    <Fact>
    Public Sub DatePickerHoldsNoDateAsMinValueAndTakesADateAgain()
        Dim picker As New NullDatePicker()
        picker.Value = DateTime.MinValue
        Assert.Equal(DateTime.MinValue, picker.Value)
        picker.Value = New Date(2024, 2, 29)
        Assert.Equal(New Date(2024, 2, 29), picker.Value)
    End Sub

    <Fact>
    Public Sub GroupboxCollapsesToItsCaptionAndExpandsBack()
        Dim box As New ExpandableGroupbox With {.Height = 140, .Caption = "Reminders"}
        box.doExpandContract()
        Assert.True(box.Height < 140)
        ' The second toggle must restore exactly the 140 set at construction, and the caption must
        ' still be the text.
        box.doExpandContract()
        Assert.Equal(140, box.Height)
        Assert.Equal("Reminders", box.Text)
    End Sub
End Class
