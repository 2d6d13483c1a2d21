''' <summary>
''' The content of a dictionary's task pane.
''' </summary>
Public Class FormInfo
    Inherits UserControl

    Public RichTextBox As New RichTextBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(RichTextBox)
    End Sub
End Class
