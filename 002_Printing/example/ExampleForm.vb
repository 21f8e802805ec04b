''' <summary>
''' Example of the Printing library: one button per job on a form with a few controls.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private ReadOnly printer As PrintForm
    ''' <summary>
    ''' Editable, so the user can choose the logbook printer before pressing the button.
    ''' </summary>
    Private ReadOnly logbookPrinterName As New TextBox With {.Text = "\\logbook-printer.example\logbook", .Width = 260}

    Public Sub New()
        Text = "Printing example"
        ClientSize = New Size(420, 220)
        printer = New PrintForm(Me)
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        panel.Controls.Add(New Label With {.Text = "Black text on white", .ForeColor = Color.Black, .BackColor = Color.White, .AutoSize = True})
        panel.Controls.Add(New CheckBox With {.Text = "A check box", .Checked = True})
        panel.Controls.Add(New ProgressBar With {.Value = 60, .Width = 200})
        ' True prints at once without the dialog, and False shows the print dialog first.
        AddButton(panel, "Print", Sub() printer.Print(True))
        AddButton(panel, "Print...", Sub() printer.Print(False))
        AddButton(panel, "Preview", Sub() printer.PrintPreview())
        panel.Controls.Add(logbookPrinterName)
        ' The printer name is read from the text box at click time.
        AddButton(panel, "Logbook", Sub() printer.PrintToLogBook(logbookPrinterName.Text, logMessage:="Logbook entry from the printing example"))
        Controls.Add(panel)
    End Sub

    Private Shared Sub AddButton(ByVal panel As Control, ByVal caption As String, ByVal job As Action)
        Dim button As New Button With {.Text = caption}
        ' The job ignores the sender and event arguments.
        AddHandler button.Click, Sub() job()
        panel.Controls.Add(button)
    End Sub

    Public Shared Sub Main()
        ' Runs the message loop until the form closes.
        Application.Run(New ExampleForm())
    End Sub

End Class
