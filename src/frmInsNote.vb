' The note dialog of DisplayInsNote: one line of the note per value.
Public Class frmInsNote
    Inherits Form

    ''' <summary>
    ''' Setting DialogResult on each button lets either one close a modal ShowDialog with that
    ''' result, with no click handler needed.
    ''' </summary>
    Private ReadOnly txtNote As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill}
    Private ReadOnly btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
    Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Insert Note"
        Controls.AddRange({txtNote, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Public Property DialogValues As ResultBuffer
        Get
            ' Every line comes back as a Text item, whatever type the value had when it was set.
            Return New ResultBuffer(txtNote.Lines.Select(Function(line) New TypedValue(LispDataType.Text, line)).ToArray())
        End Get
        Set(values As ResultBuffer)
            ' Nothing empties the box; otherwise each value becomes one line through
            ' Convert.ToString in the current culture, so a value of Nothing gives an empty line.
            txtNote.Lines = If(values Is Nothing, {}, values.AsArray().Select(Function(v) Convert.ToString(v.Value)).ToArray())
        End Set
    End Property
End Class
