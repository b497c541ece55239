''' <summary>
''' The editor menu's "Insert Date" dialog: OK or Enter closes it with DialogResult OK; Cancel, Esc or
''' the window's close box with Cancel.
''' </summary>
Public Class dtpick
    Inherits Form

    Public picker As New DateTimePicker()

    Public Sub New()
        Dim ok As New Button()
        Dim cancel As New Button()
        Dim layout As New FlowLayoutPanel()

        picker.Format = DateTimePickerFormat.Custom
        picker.CustomFormat = "dd.MM.yyyy HH:mm:ss"
        ok.Text = "OK"
        ok.DialogResult = DialogResult.OK
        cancel.Text = "Cancel"
        cancel.DialogResult = DialogResult.Cancel
        layout.AutoSize = True
        layout.Controls.AddRange(New Control() {picker, ok, cancel})

        Text = "Insert Date"
        Controls.Add(layout)
        AcceptButton = ok
        CancelButton = cancel
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub
End Class
