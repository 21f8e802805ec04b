''' <summary>
''' A print preview dialog that lets the user choose the capture settings of a PrintForm: invert
''' black and white, and include the form's caption. Each change puts the form's capture in the
''' chosen settings in place and refreshes the preview; printing from the dialog prints what it
''' shows.
''' </summary>
Public Class PrintPreviewDialogSelectSettings
    Inherits PrintPreviewDialog

    Private ReadOnly printForm As PrintForm
    Friend ReadOnly invertCheckBox As New CheckBox With {.Text = "Invert black and white", .AutoSize = True}
    Friend ReadOnly captionCheckBox As New CheckBox With {.Text = "Include form caption", .AutoSize = True}
    ' The form's captures without and with its caption, by includeFormCaption.
    Private ReadOnly captures As New Dictionary(Of Boolean, Bitmap)

    Public Sub New(ByVal printForm As PrintForm)
        Me.printForm = printForm
        invertCheckBox.Checked = printForm.invertBlackAndWhiteState
        captionCheckBox.Checked = printForm.includeFormCaption
        ' Docked at the bottom, the panel covers nothing of the page: the preview, docked to fill
        ' and in front, is laid out last, into what the toolbar and the panel leave.
        Dim settingsPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        settingsPanel.Controls.Add(invertCheckBox)
        settingsPanel.Controls.Add(captionCheckBox)
        Controls.Add(settingsPanel)
        PrintPreviewControl.Dock = DockStyle.Fill
        PrintPreviewControl.BringToFront()
        ' Once the dialog is shown it covers the form, so both captures a setting can choose are
        ' taken now, the chosen one last so that it stays in place.
        For Each caption As Boolean In {Not printForm.includeFormCaption, printForm.includeFormCaption}
            printForm.includeFormCaption = caption
            printForm.GrabScreen()
            captures(caption) = CType(printForm.formScreenshot.Clone(), Bitmap)
        Next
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
        printForm.Dispose()
        printForm.formScreenshot = CType(captures(printForm.includeFormCaption).Clone(), Bitmap)
        If printForm.invertBlackAndWhiteState Then
            printForm.InvertBlackAndWhitePixels()
        End If
        PrintPreviewControl.InvalidatePreview()
    End Sub

    ' The kept captures are freed with the dialog, as PrintForm frees each screenshot it replaces.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            For Each capture As Bitmap In captures.Values
                capture.Dispose()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
