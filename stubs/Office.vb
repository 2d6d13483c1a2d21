' Stand-in of the Office ribbon types (Microsoft.Office.Core) and of the VSTO runtime's task panes
' (Microsoft.Office.Tools): only what the add-in calls, shown in the stand-in Word window.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
    End Interface

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionRight = 2
    End Enum

    Public Class CommandBars
        Inherits List(Of CommandBarControl)

        Public Function FindControl(Optional Id As Object = Nothing) As CommandBarControl
            Return Find(Function(c) c.Id = CStr(Id))
        End Function
    End Class

    ''' <summary>
    ''' A control of the ribbon row: what its callbacks get, and what FindControl finds.
    ''' </summary>
    Public Class CommandBarControl
        Implements IRibbonControl

        Public ReadOnly Control As Control

        Friend Sub New(id As String, tag As String, control As Control)
            Me.Id = id
            Me.Tag = tag
            Me.Control = control
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag

        Public Property Caption As String
            Get
                Return Control.Text
            End Get
            Set(value As String)
                Control.Text = value
            End Set
        End Property
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPaneCollection
        Private ReadOnly host As Control

        Public Sub New(host As Control)
            Me.host = host
        End Sub

        Public Function Add(control As UserControl, title As String) As CustomTaskPane
            Return New CustomTaskPane(host, control, title)
        End Function
    End Class

    ''' <summary>
    ''' A pane docked at the right of the window under its title, with its own close button,
    ''' which only hides it, as Word's does.
    ''' </summary>
    Public Class CustomTaskPane
        Public Event VisibleChanged As EventHandler
        Public DockPosition As Microsoft.Office.Core.MsoCTPDockPosition
        Private ReadOnly Frame As New Panel With {.Dock = DockStyle.Right, .Visible = False}
        Private shown As Boolean

        Friend Sub New(host As Control, control As UserControl, title As String)
            Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 26}
            Dim close As New Button With {.Text = "×", .Dock = DockStyle.Right, .Width = 26}
            AddHandler close.Click, Sub() Visible = False
            bar.Controls.AddRange({New Label With {.Text = title, .Dock = DockStyle.Fill}, close})
            control.Dock = DockStyle.Fill
            Frame.Controls.AddRange({control, bar})
            host.Controls.Add(Frame)
            ' Docked after the ribbon row and the status line, before the document area.
            host.Controls.SetChildIndex(Frame, 1)
        End Sub

        Public WriteOnly Property Width As Integer
            Set(value As Integer)
                Frame.Width = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                If value = shown Then Return
                shown = value
                Frame.Visible = value
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub Dispose()
            Frame.Dispose()
        End Sub
    End Class

End Namespace
