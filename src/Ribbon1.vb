' Ribbon callbacks for the add-in, with the ribbon markup loaded from an embedded resource. Each
' dictionary button's Tag is an index into Module1's parallel arrays. ShowInfo loads that
' dictionary and opens a right-docked task pane holding a FormInfo. Closing the pane, whether by
' hiding it or through CloseInfo, disposes it and sets its slot to Nothing, which the lookup code
' treats as closed. Checkboxes and font buttons write their settings back to Config.ini, and
' FlushZidian empties every map so the next ShowInfo reads the files again.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools

''' <summary>
''' Office calls the ribbon callbacks by name through COM, so the class must be COM-visible.
''' </summary>
<ComVisible(True)>
Public Class Ribbon1
    Implements IRibbonExtensibility

    Private ribbon As IRibbonUI
    Public RichTextB() As RichTextBox
    Public MyForm As New FormInfo
    ''' <summary>
    ''' Index taken from the Tag of the last button handled by ShowInfo or CloseInfo.
    ''' </summary>
    Public T As Integer

    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        ' The name is matched case-insensitively against the manifest resource names.
        Return GetResourceText("shuowen.Ribbon1.xml")
    End Function

    Public Sub Ribbon_Load(ByVal ribbonUI As IRibbonUI)
        Me.ribbon = ribbonUI
        ChangeLabel()
    End Sub

    Private Sub CustomTaskPane_VisibleChanged(sender As Object, e As EventArgs)
        Dim ctp1 As Microsoft.Office.Tools.CustomTaskPane = CType(sender, Microsoft.Office.Tools.CustomTaskPane)

        ' Hiding a pane, for example with its own close button, disposes it and frees its slot.
        ' The event for becoming visible is ignored.
        Dim Index As Integer = Array.IndexOf(CtpArray, ctp1)
        If CtpArray(Index).Visible = False Then
            CtpArray(Index).Dispose()
            CtpArray(Index) = Nothing
            EnableTooltips()
            Trace.WriteLine(Date.Now & Index)
        End If
    End Sub

    Public Sub Readme(ByVal control As IRibbonControl)
        Dim myApp As Microsoft.Office.Interop.Word.Application = Globals.ThisAddIn.Application
        Dim FileName As String
        Dim myDoc As Microsoft.Office.Interop.Word.Document
        FileName = DataDir + "使用說明.docx"
        myDoc = myApp.Documents.Open(FileName)
        myDoc = Nothing
        myApp = Nothing
    End Sub

    Public Sub ShowInfo(control As IRibbonControl)
        Dim FmInfo As New FormInfo
        Dim configini As String = DataDir & "Config.ini"
        ' The size is re-read on every open, so a size saved by the font buttons applies to the
        ' new pane.
        defaultfontsize = CInt(ReadOneString("Universal", "defaultfontsize", configini))
        Dim newfont As New Font("宋体", defaultfontsize, FontStyle.Regular)
        FmInfo.RichTextBox.Font = newfont
        ' The Tag text is converted to an Integer, so Tag "2" selects the third dictionary.
        T = control.Tag
        If LoadData(T) Then
            FmInfo.RichTextBox.Text = AllInformation
        Else
            Exit Sub
        End If

        ' A dictionary whose pane is already open gets no second pane.
        If CtpArray(T) Is Nothing Then
            InfoForm(T) = FmInfo
            CtpArray(T) = Globals.ThisAddIn.CustomTaskPanes.Add(InfoForm(T), FileName(T))
            With CtpArray(T)
                .Width = CInt(Globals.ThisAddIn.Application.ActiveWindow.Width / 2)
                .DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
                .Visible = True
            End With
            ' The handler is attached after Visible is set, so opening the pane does not run it.
            AddHandler CtpArray(T).VisibleChanged, AddressOf CustomTaskPane_VisibleChanged
            DisableTooltips()
            Trace.WriteLine(Date.Now & T & "任務窗格加載成功！")
            ' Replaces the AllInformation text with a load summary that includes the entry count.
            InfoForm(T).RichTextBox.Text = vbCrLf & vbTab & FileName(T) & "數據加載已完成，共有" & ZiDian(T).Count & "条汉字数据。請在當前word文檔中選定若干漢字，此窗口將顯示查詢結果。"
        Else
            Exit Sub
        End If
    End Sub

    Public Sub CloseInfo(ByVal control As IRibbonControl)
        ' The slot is Nothing when the pane was never opened or is closed already: nothing to close.
        T = control.Tag
        If CtpArray(T) Is Nothing Then Exit Sub
        CtpArray(T).Dispose()
        CtpArray(T) = Nothing
        EnableTooltips()
        Trace.WriteLine(Date.Now & T & "任務窗格卸載成功！")
    End Sub

    ''' <summary>
    ''' Enlarges every open pane by 2 points, for example 12 to 14. Each open pane saves its new
    ''' size, so the config keeps the last pane's size.
    ''' </summary>
    Public Sub UpFontSize(control As IRibbonControl)
        Dim j As Integer
        For j = 0 To InfoForm.Length - 1
            If Not InfoForm(j) Is Nothing Then
                Dim DefaultFont As Font = InfoForm(j).RichTextBox.Font
                Dim newfont As New Font(DefaultFont.FontFamily, DefaultFont.Size + 2, DefaultFont.Style)
                InfoForm(j).RichTextBox.Font = newfont
                WriteConfig("defaultfontsize", CStr(newfont.Size))
            End If
        Next
    End Sub

    Public Sub DownFontSize(control As IRibbonControl)
        Dim j As Integer
        For j = 0 To InfoForm.Length - 1
            If Not InfoForm(j) Is Nothing Then
                Dim DefaultFont As Font = InfoForm(j).RichTextBox.Font
                ' A font needs a size above zero, so the panel stops shrinking at 1 point.
                Dim newfont As New Font(DefaultFont.FontFamily, Math.Max(DefaultFont.Size - 2, 1), DefaultFont.Style)
                InfoForm(j).RichTextBox.Font = newfont
                WriteConfig("defaultfontsize", CStr(newfont.Size))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The setting is stored both in memory and in Config.ini, so ReadConfig restores it on the
    ''' next start.
    ''' </summary>
    Public Sub onCheckBox1Change(Control As IRibbonControl, pressed As Boolean)
        If pressed = True Then
            DelNoneChinese = "1"
            WriteConfig("DelNoneChinese", "1")
        Else
            DelNoneChinese = "0"
            WriteConfig("DelNoneChinese", "0")
        End If
    End Sub

    Public Sub onCheckBox2Change(Control As IRibbonControl, pressed As Boolean)
        If pressed = True Then
            SimpleTranTradition = "1"
            WriteConfig("SimpleTranTradition", "1")
        Else
            SimpleTranTradition = "0"
            WriteConfig("SimpleTranTradition", "0")
        End If
    End Sub

    ''' <summary>
    ''' Gives the ribbon each checkbox's state; only "1" counts as pressed, and any other control id
    ''' reports unpressed.
    ''' </summary>
    Public Function GetCheckboxPressed(control As IRibbonControl) As Boolean
        If control.Id = "checkbox1" Then
            If DelNoneChinese = "1" Then
                Return True
            Else
                Return False
            End If
        ElseIf control.Id = "checkbox2" Then
            If SimpleTranTradition = "1" Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    Public Sub ChangeLabel()
        Dim cmdbarctrMenu As Microsoft.Office.Core.CommandBarControl = Nothing
        ' The caption is set only when a control with this id is found.
        cmdbarctrMenu = Globals.ThisAddIn.MyWord.CommandBars.FindControl(Id:="copyright")
        If cmdbarctrMenu IsNot Nothing Then cmdbarctrMenu.Caption = AllInformation
    End Sub

    ''' <summary>
    ''' Clears the maps instead of replacing them, so ZiDian keeps its indexes and LoadData sees
    ''' Count 0 and reloads from disk. All open panes are disposed as well.
    ''' </summary>
    Public Sub FlushZidian(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ' 刷新所有字典数据
        For Each dictionary As Dictionary(Of String, String) In ZiDian
            If dictionary.Count > 0 Then dictionary.Clear()
        Next
        For i As Integer = 0 To CtpArray.Length - 1
            If Not CtpArray(i) Is Nothing Then
                CtpArray(i).Dispose()
                CtpArray(i) = Nothing
            End If
        Next
        DataLoaded = False
    End Sub
    ''' <summary>
    ''' Returns the text of the first embedded resource whose name matches, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

End Class
