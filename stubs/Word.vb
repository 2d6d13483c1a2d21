' Stand-in of Word (Microsoft.Office.Interop.Word): only what the add-in calls, around one
' Windows Forms window that plays Word's.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Public Event WindowSelectionChange(Sel As Selection)
        Public ReadOnly Options As New Options
        Public ReadOnly CommandBars As New CommandBars
        Public ReadOnly Documents As New Documents(Me)
        Public ReadOnly ActiveWindow As Window

        Public Sub New()
            ActiveWindow = New Window(Me)
        End Sub

        Public WriteOnly Property StatusBar As String
            Set(value As String)
                ActiveWindow.Status.Text = value
            End Set
        End Property

        Friend Sub OnSelectionChange(text As String)
            RaiseEvent WindowSelectionChange(New Selection With {.Text = text})
        End Sub
    End Class

    Public Class Options
        Public ShowSelectionFloaties As Boolean = True
    End Class

    Public Class Selection
        Public Text As String
    End Class

    Public Class Document
    End Class

    Public Class Documents
        Private ReadOnly app As Application

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        ''' <summary>
        ''' Shows the paragraphs of a .docx in the document area. A missing file throws, naming it.
        ''' </summary>
        Public Function Open(FileName As Object) As Document
            Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Using zip As New ZipArchive(File.OpenRead(CStr(FileName)))
                Dim body As XDocument = XDocument.Load(zip.GetEntry("word/document.xml").Open())
                app.ActiveWindow.Body.Lines = body.Descendants(w + "p").Select(Function(p) String.Concat(p.Descendants(w + "t").Select(Function(t) t.Value))).ToArray()
            End Using
            Return New Document
        End Function
    End Class

    ''' <summary>
    ''' The window a user sees: the ribbon row, the document area, task panes at the right and the
    ''' status line. Selecting text in the document area raises WindowSelectionChange.
    ''' </summary>
    Public Class Window
        Inherits Form
        Implements IRibbonUI

        Private ReadOnly app As Application
        Public ReadOnly Body As New RichTextBox With {.Dock = DockStyle.Fill, .HideSelection = False}
        Friend ReadOnly Status As New Label With {.Dock = DockStyle.Bottom}
        Private ReadOnly Ribbon As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}

        Friend Sub New(app As Application)
            Me.app = app
            Text = "Word"
            Size = New Drawing.Size(1200, 800)
            Controls.AddRange({Body, Ribbon, Status})
            AddHandler Body.SelectionChanged, Sub() If Body.SelectionLength > 0 Then app.OnSelectionChange(Body.SelectedText)
        End Sub

        ''' <summary>
        ''' As in Word, the task panes give up width so that the document area keeps a third of the
        ''' window.
        ''' </summary>
        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            Dim panes As Control() = Controls.Cast(Of Control)().Where(Function(c) c.Dock = DockStyle.Right).ToArray()
            For Each pane As Control In panes
                pane.Width = Math.Min(pane.Width, ClientSize.Width * 2 \ 3 \ panes.Length)
            Next
            MyBase.OnLayout(e)
        End Sub

        ''' <summary>
        ''' Builds the ribbon row from the add-in's XML. Each control calls its callbacks by name.
        ''' </summary>
        Public Sub LoadRibbon(addIn As IRibbonExtensibility)
            Dim ui As XElement = XElement.Parse(addIn.GetCustomUI("Microsoft.Word.Document"))
            For Each e As XElement In ui.Descendants()
                Dim control As Control
                Select Case e.Name.LocalName
                    Case "button" : control = New Button
                    Case "checkBox" : control = New CheckBox
                    Case "labelControl" : control = New Label
                    Case Else : Continue For
                End Select
                Dim item As New CommandBarControl(e.@id, e.@tag, control) With {.Caption = e.@label}
                Dim action As String = e.@onAction
                control.AutoSize = True
                If TypeOf control Is CheckBox Then
                    Dim box As CheckBox = control
                    box.Checked = CallByName(addIn, e.@getPressed, CallType.Method, item)
                    AddHandler box.CheckedChanged, Sub() CallByName(addIn, action, CallType.Method, item, box.Checked)
                ElseIf action IsNot Nothing Then
                    AddHandler control.Click, Sub() CallByName(addIn, action, CallType.Method, item)
                End If
                app.CommandBars.Add(item)
                Ribbon.Controls.Add(control)
            Next
            CallByName(addIn, ui.@onLoad, CallType.Method, Me)
        End Sub
    End Class

End Namespace
