' Keeps the shared state for a Word add-in that looks up selected text in several dictionaries,
' each shown in its own custom task pane. ReadConfig reads Config.ini from DataDir into parallel
' name, path and extension arrays. Initiate must follow it, since it sizes CtpArray and InfoForm
' from FilePath and adds one empty map to ZiDian per path, so every array shares one index.
' LoadData fills a map on first use from a .txt or .xlsx file. UpdateCTP then looks up each
' character of the selection, or each segmented word through UpdateCTP2, writes the entries into
' each open pane, and restyles the headwords with SetFont or SetFont2.
Imports System.IO
Imports System.Drawing
Imports System.Text
Imports System.Globalization
Imports JiebaNet.Segmenter
Module Module1 'module 类似静态类
    ''' <summary>
    ''' One headword-to-entry map per configured dictionary, indexed like FileName and FilePath.
    ''' Each value is the whole entry text starting with its headword, and an empty map means the
    ''' dictionary is not loaded yet.
    ''' </summary>
    Public ZiDian As New List(Of Dictionary(Of String, String))
    ''' <summary>
    ''' A single flag for all dictionaries: any successful load sets it, and FlushZidian resets it.
    ''' </summary>
    Public DataLoaded As Boolean = False
    Public SelText As String = ""
    Public DataDir As String '字典路径
    ''' <summary>
    ''' Scratch set used during one lookup pass so that a character or word repeated in the
    ''' selection is listed only once. It is cleared before each pane is filled.
    ''' </summary>
    Public DicofSelect As New Dictionary(Of String, String)
    Public DictionaryName As String = ""
    Public DicFileName As String = ""
    Public AppName As String = ""
    Public Version As String = ""
    Public Author As String = ""
    Public AppTime As String = ""
    Public Contact As String = ""
    Public CopyRight As String = ""
    Public AllInformation As String = ""
    ''' <summary>
    ''' InfoForm and CtpArray are sized in Initiate with one slot per dictionary; a Nothing slot in
    ''' CtpArray means that pane is closed.
    ''' </summary>
    Public InfoForm() As FormInfo
    Public CtpArray() As Microsoft.Office.Tools.CustomTaskPane
    ''' <summary>
    ''' Both switches hold the text "1" or "0" exactly as stored in Config.ini; only "1" turns the
    ''' option on.
    ''' </summary>
    Public DelNoneChinese As String
    Public SimpleTranTradition As String
    Public defaultfontsize As Integer

    ''' <summary>
    ''' Filled by ReadConfig by splitting the config lists, so the same position in each array
    ''' describes the same dictionary.
    ''' </summary>
    Public FileName() As String
    Public FilePath() As String
    Public FileExtension() As String

    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Long

    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lplFilename As String) As Long

    ''' <summary>
    ''' Returns True at once when the map at t already has entries, so reopening a pane skips the
    ''' file read. Otherwise it picks a reader by the lowercased extension from ReadConfig: a path
    ''' "x.XLSX" gives ".xlsx" and goes to ReadExcelFromResources. A failing reader has already
    ''' shown its own message, so this only returns False.
    ''' </summary>
    Function LoadData(ByVal t As Integer) As Boolean

        '选择目录，读取文件
        If ZiDian(t).Count > 0 Then
            DataLoaded = True
            Return True
        End If

        Try
            Globals.ThisAddIn.MyWord.StatusBar = "請耐心等候，正在加載字典數據……"

            If FileExtension(t) = ".txt" Then
                If ReadTxtFromResources(t) = True Then
                    Globals.ThisAddIn.MyWord.StatusBar = FileName(t) & "數據加載已完成！"
                    DataLoaded = True
                    Return True
                Else
                    Return False
                End If
            ElseIf FileExtension(t) = ".xlsx" Then
                If ReadExcelFromResources(t) = True Then
                    Globals.ThisAddIn.MyWord.StatusBar = FileName(t) & "數據加載已完成！"
                    DataLoaded = True
                    Return True
                Else
                    Return False
                End If
            Else
                MsgBox("字典文件配置不正確，軟件將退出！")
                Return False
            End If
        Catch ex As Exception
            MsgBox("  發生未知錯誤，錯誤信息是：" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A UTF-8 file, one "字：釋義" entry a line, keyed by the text before the first "：". Lines
    ''' without one are skipped, and a repeated headword keeps its first entry.
    ''' </summary>
    Function ReadTxtFromResources(ByVal t As Integer) As Boolean
        Try
            ' DataDir is joined to the relative path by plain concatenation, so it has to end with
            ' a path separator.
            For Each line As String In File.ReadAllLines(DataDir & FilePath(t), Encoding.UTF8)
                ' The full-width colon is searched, not ":". Requiring k > 0 also drops a line
                ' that starts with the colon, which would give an empty headword; "一：…" gives k =
                ' 1 and the key "一".
                Dim k As Integer = line.IndexOf("：")
                If k > 0 AndAlso Not ZiDian(t).ContainsKey(line.Substring(0, k)) Then ZiDian(t).Add(line.Substring(0, k), line)
            Next
            Return True
        Catch ex As Exception
            Return CannotRead(t, ex)
        End Try
    End Function

    ''' <summary>
    ''' The first sheet of an .xlsx file: column A the headword, column B its definition. Rows
    ''' without a headword are skipped, and a repeated headword keeps its first entry.
    ''' </summary>
    Function ReadExcelFromResources(ByVal t As Integer) As Boolean
        Try
            ' The OpenXml reader handles .xlsx only and reads the first sheet row by row. A header
            ' row, if present, is read as data like any other row.
            Using stream As FileStream = File.OpenRead(DataDir & FilePath(t)), reader = ExcelDataReader.ExcelReaderFactory.CreateOpenXmlReader(stream)
                While reader.Read()
                    Dim key As String = Convert.ToString(reader.GetValue(0))
                    ' The value is built in the same "headword：definition" form as a text line, so
                    ' both file types display alike and each entry starts with its key.
                    If key <> "" AndAlso Not ZiDian(t).ContainsKey(key) Then ZiDian(t).Add(key, key & "：" & Convert.ToString(reader.GetValue(1)))
                End While
            End Using
            Return True
        Catch ex As Exception
            Return CannotRead(t, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False so that a reader can end with Return CannotRead(...).
    ''' </summary>
    Function CannotRead(ByVal t As Integer, ByVal ex As Exception) As Boolean
        MsgBox("無法讀取字典文件" & DataDir & FilePath(t) & "，錯誤信息是：" & ex.Message)
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the text of every open pane from the selection passed in. With DelNoneChinese on,
    ''' the filters remove Latin letters, digits, punctuation and symbols, control and format
    ''' characters, CJK punctuation and all whitespace before lookup.
    ''' </summary>
    Public Sub UpdateCTP(Content As String)

        Dim ret As String
        If DelNoneChinese = "1" Then
            Dim regAlphabet As String = "[a-zA-Z]+"
            Dim regNumber As String = "[0-9]+"
            Dim regPunctuation As String = "[\p{P}\p{S}]+"
            ' The class subtracts surrogates from \p{C}, so characters outside the BMP, which are
            ' stored as surrogate pairs, survive the filter.
            Dim regNonCJKChars As String = "[\p{C}-[\p{Cs}\p{IsCJKUnifiedIdeographs}]]+"
            Dim regCommonPunctuation As String = "[\p{IsCJKSymbolsandPunctuation}]+"
            Dim regNewLine As String = "[\r\s\t]+"

            ret = System.Text.RegularExpressions.Regex.Replace(Content, regAlphabet, "")
            ret = System.Text.RegularExpressions.Regex.Replace(ret, regNumber, "")
            ret = System.Text.RegularExpressions.Regex.Replace(ret, regPunctuation, "")
            ret = System.Text.RegularExpressions.Regex.Replace(ret, regNonCJKChars, "")
            ret = System.Text.RegularExpressions.Regex.Replace(ret, regCommonPunctuation, "")
            ret = System.Text.RegularExpressions.Regex.Replace(ret, regNewLine, "") '换行
        Else
            ret = Content
        End If

        ' 使用 StringInfo 类来按字符（包括多字节字符）进行拆分
        Dim stringInfo As New StringInfo(ret)
        ' StringInfo walks text elements, so a two-unit surrogate pair is looked up as one key.
        ' The array is declared with upper bound FilePath.Count, but only indexes below
        ' CtpArray.Length are used.
        Dim a(FilePath.Count) As String
        ' 将分割后的元素放入数组长度
        Dim i As Integer
        Dim t As Integer = CtpArray.Length
        For i = 0 To t - 1
            If CtpArray(i) Is Nothing Then
                Continue For
            Else
                a(i) = ""
                If DicofSelect.Count > 0 Then DicofSelect.Clear()
                ' This dictionary is looked up by word rather than by character. It receives the
                ' raw Content because UpdateCTP2 does its own filtering, and UpdateCTP2 always
                ' works on slot 3, so this branch relies on that dictionary being the fourth
                ' configured entry.
                If FileName(i) = "现代汉语词典" Then
                    UpdateCTP2(Content)
                    Continue For
                End If

                For j As Integer = 0 To stringInfo.LengthInTextElements - 1
                    Dim c As String = stringInfo.SubstringByTextElements(j, 1)
                    If SimpleTranTradition = "1" Then
                        ' Only single UTF-16 characters go through StrConv. Surrogate pairs are
                        ' left unchanged, and a simplified 汉 becomes 漢 to match traditional
                        ' headwords.
                        If Len(c) = 1 Then
                            c = StrConv(c, VbStrConv.TraditionalChinese)
                        End If
                    End If
                    ' First occurrence only: a selection "人人" yields one entry.
                    If Not DicofSelect.ContainsKey(c) Then
                        DicofSelect.Add(c, c)
                        If ZiDian(i).ContainsKey(c) Then
                            ' The leading Tab before each entry is the marker that SetFont
                            ' searches for to find the headword.
                            a(i) = a(i) & ControlChars.Tab & ZiDian(i)(c) & ControlChars.CrLf & ControlChars.CrLf
                        Else
                            a(i) = a(i) & ControlChars.Tab & c & "：不收該字。也許是異體字的原因，請改變字形查詢。" & ControlChars.CrLf & ControlChars.CrLf
                        End If
                    End If
                Next

                ' The size is read before the text is replaced. It is handed to SetFont's Integer
                ' parameter, which rounds it.
                Dim FontSize As Single = InfoForm(i).RichTextBox.Font.Size
                InfoForm(i).RichTextBox.Text = a(i)
                InfoForm(i).RichTextBox.ScrollToCaret()
                SetFont(FontSize, i)
            End If
        Next
    End Sub

    Public Sub UpdateCTP2(Content As String)

        If CtpArray(3) IsNot Nothing Then
            If DicofSelect.Count > 0 Then DicofSelect.Clear()
            Dim RemovedNumber As String
            Dim CtpSegment As String = ""
            Dim regNumber As String = "[0-9]+"
            Dim regNonCJKChars As String = "[\p{C}-[\p{Cs}\p{IsCJKUnifiedIdeographs}]]+"
            Dim regNewLine As String = "[\r\s\t]+"
            Dim regPunctuation As String = "[\p{P}\p{S}]+"
            Dim regCommonPunctuation As String = "[\p{IsCJKSymbolsandPunctuation}]+"

            ' Uses the same filters as UpdateCTP, without removing Latin letters, and then
            ' converts the text to simplified Chinese. As a result, only simplified headwords in
            ' slot 3 can match.
            RemovedNumber = System.Text.RegularExpressions.Regex.Replace(Content, regNumber, "")
            RemovedNumber = System.Text.RegularExpressions.Regex.Replace(RemovedNumber, regNonCJKChars, "")
            RemovedNumber = System.Text.RegularExpressions.Regex.Replace(RemovedNumber, regNewLine, "")
            RemovedNumber = System.Text.RegularExpressions.Regex.Replace(RemovedNumber, regPunctuation, "")
            RemovedNumber = System.Text.RegularExpressions.Regex.Replace(RemovedNumber, regCommonPunctuation, "")
            RemovedNumber = StrConv(RemovedNumber, VbStrConv.SimplifiedChinese) '简体转换
            ' 创建分词器对象
            Dim segmenter As JiebaSegmenter = New JiebaSegmenter()
            ' 对文本进行分词
            Dim wordList As List(Of String) = segmenter.Cut(RemovedNumber, False, True)
            Dim Ctp_Two_Segment() As String = wordList.ToArray()
            For Each Segment As String In Ctp_Two_Segment
                If Not DicofSelect.ContainsKey(Segment) Then
                    DicofSelect.Add(Segment, Segment)
                    If ZiDian(3).ContainsKey(Segment) Then
                        CtpSegment = CtpSegment & ControlChars.Tab & ZiDian(3)(Segment) & ControlChars.CrLf & ControlChars.CrLf
                    Else
                        CtpSegment = CtpSegment & ControlChars.Tab & Segment & "找不到该词" & ControlChars.CrLf & ControlChars.CrLf
                    End If
                End If
            Next

            Dim FontSize As Single = InfoForm(3).RichTextBox.Font.Size
            InfoForm(3).RichTextBox.Text = CtpSegment
            InfoForm(3).RichTextBox.ScrollToCaret()
            ' Distinct keeps first-occurrence order, which is the order the entries were appended.
            ' For segments 我, 爱, 我 it passes {我, 爱}, so the n-th tab in the text pairs with the
            ' n-th segment.
            SetFont2(FontSize, Ctp_Two_Segment.Distinct().ToArray())
        End If
    End Sub

    ''' <summary>
    ''' Picks a display font from the dictionary name and sets the character after each tab to it,
    ''' 12 points larger than the box font: size 10 gives 22. For 說文解字, the character after each "]"
    ''' is also enlarged and coloured blue.
    ''' </summary>
    Public Sub SetFont(ByVal FontSize As Integer, ByVal t As Integer)
        Dim fontName As String = ""
        Dim IsShuowen As Boolean = False
        Select Case FileName(t)
            Case "說文解字"
                fontName = "YYY說文小篆"
                IsShuowen = True
            Case "康熙字典"
                fontName = "康熙字典体（全字库）"
            Case Else
                fontName = "宋体"
        End Select

        ' 创建新字体
        Dim newFont As New Font(fontName, FontSize + 12, FontStyle.Regular)
        ' 遍历文本，找到每个制表符，并将其后的一个字设置为新的字体
        Dim startIndex As Integer = -1
        Dim length As Integer = 0
        ' The text is read back from the control rather than taken from UpdateCTP's string, so the
        ' offsets match what the control holds for Select.
        Dim text As String = InfoForm(t).RichTextBox.Text
        With InfoForm(t).RichTextBox
            .SuspendLayout()
            For i As Integer = 0 To text.Length - 1
                If text(i) = ControlChars.Tab Then
                    startIndex = i + 1
                    If startIndex < text.Length Then
                        ' A surrogate pair is selected as two units, so a character outside the
                        ' BMP is restyled whole.
                        length = If(Char.IsSurrogatePair(text, startIndex), 2, 1)
                    End If
                End If
                If startIndex <> -1 AndAlso length > 0 Then
                    .Select(startIndex, length)
                    .SelectionFont = newFont
                    ' Skips past the styled character so it is not scanned again.
                    i = startIndex + length - 1
                    startIndex = -1
                    length = 0
                End If
            Next
            If IsShuowen Then
                For i As Integer = 0 To text.Length - 1
                    If text(i) = "]" Then
                        startIndex = i + 1
                        If startIndex < text.Length Then
                            length = If(Char.IsSurrogatePair(text, startIndex), 2, 1)
                        End If
                    End If
                    If startIndex <> -1 AndAlso length > 0 Then
                        .Select(startIndex, length)
                        .SelectionFont = newFont
                        .SelectionColor = Color.Blue
                        i = startIndex + length - 1
                        startIndex = -1
                        length = 0
                    End If
                Next
            End If
            .ResumeLayout()
        End With
    End Sub
    ''' <summary>
    ''' For each tab, bolds and colours the next Len(segment) characters blue in slot 3. Every entry
    ''' written by UpdateCTP2 starts with its segment, so a tab at 0 with segment "我们" selects
    ''' offsets 1 to 2.
    ''' </summary>
    Public Sub SetFont2(ByVal FontSize As Integer, ByVal Segment() As String)
        Dim fontName As String = "宋体"
        Dim newfont As New Font(fontName, FontSize + 12, FontStyle.Bold)
        Dim text As String = InfoForm(3).RichTextBox.Text
        Dim segmentIndex As Integer = 0
        Dim startIndex As Integer = 0
        With InfoForm(3).RichTextBox
            .SuspendLayout()
            While startIndex < text.Length
                ' 查找制表符所在的位置
                Dim tabIndex As Integer = text.IndexOf(vbTab, startIndex)
                If tabIndex = -1 Then
                    Exit While ' 如果没有找到更多的制表符则退出循环
                End If

                ' 制表符后的位置就是需要设置字体的起始位置
                Dim segmentStart As Integer = tabIndex + 1
                ' 确定段落的长度
                Dim segmentLength As Integer = Len(Segment(segmentIndex))
                ' 确保段落结束位置不超出文本长度
                Dim segmentEnd As Integer = segmentStart + segmentLength
                If segmentEnd > text.Length Then
                    segmentEnd = text.Length
                End If

                ' 选择段落并设置字体
                .[Select](segmentStart, segmentEnd - segmentStart)
                .SelectionFont = newfont
                .SelectionColor = Color.Blue

                ' 更新开始位置以继续搜索
                startIndex = segmentEnd
                segmentIndex += 1
            End While
            .ResumeLayout()
        End With
    End Sub

    ''' <summary>
    ''' Turns off Word's mini toolbar that appears on selection while a pane is open. A failure is
    ''' only written to debug output.
    ''' </summary>
    Public Sub DisableTooltips()
        Try
            ' 禁用悬浮提示
            Globals.ThisAddIn.Application.Options.ShowSelectionFloaties = False
        Catch ex As Exception
            Debug.WriteLine("禁用悬浮提示失败: " & ex.Message)
        End Try
    End Sub
    Public Sub EnableTooltips()
        Try
            ' 启用悬浮提示
            Globals.ThisAddIn.Application.Options.ShowSelectionFloaties = True
        Catch ex As Exception
            Debug.WriteLine("启用悬浮提示失败: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The API result passes through the Boolean r, so success comes back as -1 and failure as 0.
    ''' </summary>
    Public Function WriteOneString(ByVal section As String, ByVal key As String, ByVal value As String, ByVal filename As String) As Long
        ' lpAppName ：INI 文件中的一个字段名 
        ' lpKeyName ：lpAppName下的一个键名，通俗讲就是一个变量名，如果为NULL，则把指定lpAppName字段下所有的变量都删除 
        ' lpString ：如果INI文件中存在指定的Key（lpKeyName）,则用此字符串来更新原INI文件中的字符串,如果INI文件中不存在指定的Key(lpKeyName),则更新lpAppName指定的字段名中的Key=lpString；如果lpString为NULL，则删除指 定lpAppName段落下的Key（lpKeyName） 
        '   lpFileName ：要写的INI文件的全路径和文件名

        Dim p As String, r As Boolean
        p = value & Chr(0)
        r = WritePrivateProfileString(section, key, p, filename)
        Return r
    End Function

    ''' <summary>
    ''' Fills a 1000-character buffer of spaces, which the API overwrites with the value and a
    ''' terminating null. InStr finds that null: for "12", v = 3 and Left gives "12". A missing key
    ''' yields the empty default.
    ''' </summary>
    Public Function ReadOneString(ByVal section As String, ByVal key As String, ByVal Filename As String) As String

        ' lpAppName ：INI 文件中的一个字段名 
        ' lpKeyName ：lpAppName下的一个键名，通俗讲就是一个变量名，如果为NULL，则把指定lpAppName字段下所有的变量都读入，中间以Chr(0)分割
        ' lpDefault ：如果根据lpAppName和lpKeyName没有找到相应的Value（键值）时，就将此值拷贝到 lpReturnedString指定的缓冲区中
        '   lpReturnedString ：接收INI文件中的值的缓冲区，以ASCII 0结尾 
        '   nSize ： lpReturnedString缓冲区的长度 
        '   lpFileName ：INI文件的全路径和文件名

        Dim p As String, r As Long, v As Integer
        Dim [Default] As String = ""
        p = Space(1000)
        r = GetPrivateProfileString(section, key, [Default], p, 1000, Filename)
        v = InStr(p, Chr(0))
        Return (Trim(Left(p, v - 1)))

    End Function

    ''' <summary>
    ''' All keys are read from the [Universal] section of Config.ini in DataDir.
    ''' </summary>
    Public Sub ReadConfig()
        Dim configini As String = DataDir & "Config.ini"
        DictionaryName = ReadOneString("Universal", "DictionaryName", configini)
        DicFileName = ReadOneString("Universal", "DicFileName", configini)
        AppName = ReadOneString("Universal", "AppName", configini)
        Version = ReadOneString("Universal", "Version", configini)
        Author = ReadOneString("Universal", "Author", configini)
        AppTime = ReadOneString("Universal", "AppTime", configini)
        Contact = ReadOneString("Universal", "Contact", configini)
        CopyRight = ReadOneString("Universal", "CopyRight", configini)
        DelNoneChinese = ReadOneString("Universal", "DelNoneChinese", configini)
        SimpleTranTradition = ReadOneString("Universal", "SimpleTranTradition", configini)
        ' CInt throws on an empty or non-numeric value, so this key must be present and numeric.
        defaultfontsize = CInt(ReadOneString("Universal", "defaultfontsize", configini))
        ' Both lists are split on the full-width comma "，". For example, "a.txt，b.xlsx" gives
        ' FilePath {"a.txt", "b.xlsx"}, and names must appear in the same order as paths.
        FileName = Split(DictionaryName, "，")
        FilePath = Split(DicFileName, "，")
        ' Splitting again only gives FileExtension the same length as FilePath; the loop below
        ' overwrites each item with its lowercased extension.
        FileExtension = Split(DicFileName, "，")
        For j As Integer = 0 To FilePath.Length - 1
            FileExtension(j) = Path.GetExtension(FilePath(j)).ToLower
        Next
        AllInformation = vbCrLf & "    " & AppName & Version & vbCrLf & "    " & Author & vbCrLf
        AllInformation = AllInformation & "    " & Contact & vbCrLf & "    " & AppTime
    End Sub

    Public Sub WriteConfig(ByVal Item As String, ByVal Value As String)
        Dim configini As String = DataDir & "Config.ini"
        WriteOneString("Universal", Item, Value, configini)
    End Sub

    ''' <summary>
    ''' ZiDian is appended to, not reset, so its indexes line up with FilePath only when this runs
    ''' once, after ReadConfig.
    ''' </summary>
    Public Sub Initiate()
        Dim length As Integer = FilePath.Count
        ReDim CtpArray(length - 1)
        ReDim InfoForm(length - 1)
        For i = 0 To length - 1
            ZiDian.Add(New Dictionary(Of String, String))
        Next
    End Sub

End Module
