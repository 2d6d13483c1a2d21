' The start: plays Word's part, loading the add-in into the stand-in Word window.
Public Module Start
    Public Function Join() As Microsoft.Office.Interop.Word.Application
        Dim word As New Microsoft.Office.Interop.Word.Application
        Dim addIn As New shuowen.ThisAddIn(word)
        addIn.Startup()
        word.ActiveWindow.LoadRibbon(addIn.CreateRibbonExtensibilityObject())
        Return word
    End Function

    Public Sub Main()
        System.Windows.Forms.Application.Run(Join().ActiveWindow)
    End Sub
End Module
