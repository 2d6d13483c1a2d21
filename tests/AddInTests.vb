Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports shuowen
Imports Xunit

''' <summary>
''' The add-in as the start joins it to the stand-in Word, driven through its ribbon and the
''' document's selection. The add-in's state is global, so the start runs once for all tests, and
''' each test begins with the ribbon's reload and both checkboxes off.
''' </summary>
Public Class AddInTests
    ''' <summary>
    ''' Start.Join builds the Word window, starts the add-in and loads its ribbon, so every test
    ''' here shares one ribbon, one CommandBars list and one set of panes.
    ''' </summary>
    Private Shared ReadOnly Word As Microsoft.Office.Interop.Word.Application = Start.Join()

    ''' <summary>
    ''' Reading Handle is enough to create the document area's window; without it, the
    ''' SelectionChanged events that SelectText relies on would not reach the add-in.
    ''' </summary>
    Shared Sub New()
        ' The document area raises selection events once it has its window, as it has on screen.
        Dim window As IntPtr = Word.ActiveWindow.Body.Handle
    End Sub

    ''' <summary>
    ''' Setting Checked raises CheckedChanged only when the value changes, so a box that is already
    ''' off runs no callback here.
    ''' </summary>
    Public Sub New()
        Click("FlushZidian")
        Check("checkbox1", False)
        Check("checkbox2", False)
    End Sub

    Private Shared Sub Click(id As String)
        ' OnClick is protected, so it is called through reflection; it raises Click just as a
        ' user's click would and runs the handler that LoadRibbon attached. An unknown id makes
        ' FindControl return Nothing, and the call then throws.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Word.CommandBars.FindControl(Id:=id).Control, {EventArgs.Empty})
    End Sub

    Private Shared Sub Check(id As String, pressed As Boolean)
        ' The CheckedChanged handler passes the new state to the add-in's onAction callback.
        CType(Word.CommandBars.FindControl(Id:=id).Control, CheckBox).Checked = pressed
    End Sub

    Private Shared Sub SelectText(text As String)
        ' SelectAll gives a selection of nonzero length, so Window raises WindowSelectionChange
        ' with the whole text.
        Word.ActiveWindow.Body.Text = text
        Word.ActiveWindow.Body.SelectAll()
    End Sub

    ''' <summary>The entries that pane t lists, in order.</summary>
    Private Shared Function Entries(t As Integer) As String()
        ' The pane's text is split on tabs, empty pieces are dropped and the rest are trimmed, so
        ' "a" tab tab "b " gives {"a", "b"}.
        Return InfoForm(t).RichTextBox.Text.Split({vbTab}, StringSplitOptions.RemoveEmptyEntries).Select(Function(e) e.Trim()).ToArray()
    End Function

    <Fact>
    Public Sub StartReadsTheConfig()
        ' The four arrays run in parallel: index t is the dictionary that ShowInfo t, ZiDian(t),
        ' InfoForm(t) and CtpArray(t) refer to.
        Assert.Equal({"說文解字", "康熙字典", "廣韻", "现代汉语词典"}, FileName)
        Assert.Equal({"shuowen.txt", "kangxi.xlsx", "guangyun.txt", "xiandai.xlsx"}, FilePath)
        Assert.Equal({".txt", ".xlsx", ".txt", ".xlsx"}, FileExtension)
        Assert.Equal(Path.Combine(Path.GetDirectoryName(GetType(Ribbon1).Assembly.Location), "Resources") & Path.DirectorySeparatorChar, DataDir)
        Assert.Equal(vbCrLf & "    說文查字V1.0" & vbCrLf & "    作者：說文查字開發組" & vbCrLf & "    聯繫：見項目說明" & vbCrLf & "    2026年12月", AllInformation)
    End Sub

    <Theory>
    <InlineData("checkbox1", "DelNoneChinese")>
    <InlineData("checkbox2", "SimpleTranTradition")>
    Public Sub CheckboxSavesItsKey(id As String, key As String)
        ' Each pass saves the key as 1 or 0, reads the file back, and checks that a fresh Ribbon1
        ' reports the saved state; ending on False leaves the box off.
        For Each pressed As Boolean In {True, False}
            Check(id, pressed)
            Assert.Contains(key & "=" & If(pressed, "1", "0"), File.ReadAllText(DataDir & "Config.ini"))
            ReadConfig()
            Assert.Equal(pressed, New Ribbon1().GetCheckboxPressed(Word.CommandBars.FindControl(Id:=id)))
        Next
    End Sub

    <Fact>
    Public Sub FontButtonsResizeEveryOpenPaneAndSaveTheSize()
        Click("ShowInfo0")
        Click("ShowInfo1")
        For Each change In {("UpFontSize", 12), ("DownFontSize", 10)}
            ' After each click, both open panes and Config.ini must hold the same size.
            Click(change.Item1)
            Assert.Equal(change.Item2, InfoForm(0).RichTextBox.Font.Size)
            Assert.Equal(change.Item2, InfoForm(1).RichTextBox.Font.Size)
            Assert.Contains("defaultfontsize=" & change.Item2, File.ReadAllText(DataDir & "Config.ini"))
        Next
    End Sub

    <Fact>
    Public Sub ShowInfoLoadsTxtAndXlsxDictionaries()
        Click("ShowInfo1")
        Dim pane As Microsoft.Office.Tools.CustomTaskPane = CtpArray(1)
        Dim text As String = InfoForm(1).RichTextBox.Text
        Assert.Contains("康熙字典數據加載已完成，共有10条", text)
        Assert.Equal("一：數之始，最小的正整數。又同一、專一。", ZiDian(1)("一"))
        ' A second click must reuse the same pane and leave its text unreloaded.
        Click("ShowInfo1")
        Assert.Same(pane, CtpArray(1))
        Assert.Equal(text, InfoForm(1).RichTextBox.Text)
        Click("ShowInfo2")
        ' The title and the blank line are skipped, and 中 keeps its first reading.
        Assert.Equal(7, ZiDian(2).Count)
        Assert.StartsWith("中：陟弓切", ZiDian(2)("中"))
    End Sub

    <Fact>
    Public Sub SelectionListsEachCharacterOnceInEveryOpenPane()
        Click("ShowInfo0")
        Click("ShowInfo2")
        ' The repeated character is listed only once, and a character missing from dictionary 0
        ' gets the fixed message while dictionary 2 still lists it.
        SelectText("說文說東")
        Assert.Equal({ZiDian(0)("說"), ZiDian(0)("文"), "東：不收該字。也許是異體字的原因，請改變字形查詢。"}, Entries(0))
        Assert.Equal({ZiDian(2)("說"), ZiDian(2)("文"), ZiDian(2)("東")}, Entries(2))
    End Sub

    <Fact>
    Public Sub CheckboxesDropNonChineseAndTurnSimplifiedToTraditional()
        Click("ShowInfo0")
        Check("checkbox1", True)
        ' With checkbox1 on, the letter, the digit and the full-width comma are dropped before
        ' lookup.
        SelectText("說a1，文")
        Assert.Equal({ZiDian(0)("說"), ZiDian(0)("文")}, Entries(0))
        Check("checkbox1", False)
        Check("checkbox2", True)
        ' With checkbox2 on, the selection is converted to traditional characters before lookup,
        ' so the entries match the earlier ones.
        SelectText("说文")
        Assert.Equal({ZiDian(0)("說"), ZiDian(0)("文")}, Entries(0))
    End Sub

    <Fact>
    Public Sub ModernDictionaryListsEachWord()
        Click("ShowInfo3")
        SelectText("我們喜歡學習漢字，我們喜歡書本。")
        ' Dictionary 3 is looked up word by word under simplified keys, and a word it lacks gives
        ' a message instead of an entry.
        Assert.Equal({ZiDian(3)("我们"), ZiDian(3)("喜欢"), ZiDian(3)("学习"), ZiDian(3)("汉字"), "书本找不到该词"}, Entries(3))
    End Sub

    <Fact>
    Public Sub ClosedPaneOpensAgain()
        Click("ShowInfo0")
        Click("CloseInfo0")
        Assert.Null(CtpArray(0))
        Click("ShowInfo0")
        ' What the pane's own close button does.
        CtpArray(0).Visible = False
        Assert.Null(CtpArray(0))
        ' Its ribbon close button then has nothing to close.
        Click("CloseInfo0")
        ' Both ways of closing leave CtpArray(0) empty, so this click must build a new pane that
        ' is visible.
        Click("ShowInfo0")
        Assert.True(CtpArray(0).Visible)
    End Sub

    <Fact>
    Public Sub FlushReadsTheFilesAgain()
        Click("ShowInfo2")
        Dim dictionary As String = DataDir & FilePath(2)
        Dim original As String = File.ReadAllText(dictionary)
        ' Finally puts the file back even when an assertion fails, since the other tests read the
        ' same dictionary.
        Try
            File.AppendAllText(dictionary, "西：先稽切，平聲十二齊。" & vbLf)
            ' Flushing empties the loaded dictionary and drops its pane; the file is read again
            ' only at the next ShowInfo.
            Click("FlushZidian")
            Assert.Empty(ZiDian(2))
            Assert.Null(CtpArray(2))
            Click("ShowInfo2")
            Assert.Equal("西：先稽切，平聲十二齊。", ZiDian(2)("西"))
        Finally
            File.WriteAllText(dictionary, original)
        End Try
    End Sub

    <Fact>
    Public Sub ReadmeShowsTheGuide()
        Click("Readme")
        Assert.StartsWith("說文查字使用說明", Word.ActiveWindow.Body.Text)
    End Sub

    <Fact>
    Public Sub CopyrightLabelShowsTheAboutText()
        Assert.Equal(AllInformation, Word.CommandBars.FindControl(Id:="copyright").Caption)
    End Sub
End Class
