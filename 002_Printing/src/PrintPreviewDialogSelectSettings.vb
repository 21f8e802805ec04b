''' <summary>
''' A print preview dialog that lets the user choose the capture settings of a PrintForm: invert
''' black and white, and include the form's caption. Each change captures the form again and
''' refreshes the preview; printing from the dialog prints what it shows.
''' </summary>
Public Class PrintPreviewDialogSelectSettings
    Inherits PrintPreviewDialog

    Private ReadOnly printForm As PrintForm
    Friend ReadOnly invertCheckBox As New CheckBox With {.Text = "Invert black and white", .AutoSize = True}
    Friend ReadOnly captionCheckBox As New CheckBox With {.Text = "Include form caption", .AutoSize = True}

    Public Sub New(ByVal printForm As PrintForm)
        Me.printForm = printForm
        invertCheckBox.Checked = printForm.invertBlackAndWhiteState
        captionCheckBox.Checked = printForm.includeFormCaption
        Dim settingsPanel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        settingsPanel.Controls.Add(invertCheckBox)
        settingsPanel.Controls.Add(captionCheckBox)
        Controls.Add(settingsPanel)
        ' PrintPreview captures without inverting, so the shown page is inverted here.
        If printForm.invertBlackAndWhiteState Then
            printForm.InvertBlackAndWhitePixels()
        End If
        AddHandler invertCheckBox.CheckedChanged, AddressOf SettingsChanged
        AddHandler captionCheckBox.CheckedChanged, AddressOf SettingsChanged
    End Sub

    Private Sub SettingsChanged(ByVal sender As Object, ByVal e As EventArgs)
        printForm.invertBlackAndWhiteState = invertCheckBox.Checked
        printForm.includeFormCaption = captionCheckBox.Checked
        printForm.GrabScreen()
        If printForm.invertBlackAndWhiteState Then
            printForm.InvertBlackAndWhitePixels()
        End If
        PrintPreviewControl.InvalidatePreview()
    End Sub

End Class
