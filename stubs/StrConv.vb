' Stand-in of StrConv for Mono, whose Visual Basic run-time can't convert between simplified and
' traditional Chinese: those two go through OpenCC, every other conversion is handed on.
Imports System.Runtime.InteropServices

Module ChineseStrConv
    Private Const OpenCC As String = "libopencc.so.1.1"
    ' Opening a converter loads its dictionaries, so each is opened once and kept until the end.
    Private ReadOnly Converters As New Dictionary(Of String, IntPtr)

    <DllImport(OpenCC)> Private Function opencc_open(configFileName As String) As IntPtr
    End Function

    ' A length of -1 stands for a NUL-terminated input.
    <DllImport(OpenCC)> Private Function opencc_convert_utf8(opencc As IntPtr, input As String, length As IntPtr) As IntPtr
    End Function

    <DllImport(OpenCC)> Private Sub opencc_convert_utf8_free(str As IntPtr)
    End Sub

    <DllImport(OpenCC)> Private Function opencc_close(opencc As IntPtr) As Integer
    End Function

    Public Function StrConv(str As String, Conversion As VbStrConv, Optional LocaleID As Integer = 0) As String
        Dim config As String
        Select Case Conversion
            Case VbStrConv.TraditionalChinese : config = "s2t.json"
            Case VbStrConv.SimplifiedChinese : config = "t2s.json"
            Case Else : Return Strings.StrConv(str, Conversion, LocaleID)
        End Select
        If Not Converters.ContainsKey(config) Then
            Converters(config) = opencc_open(config)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() opencc_close(Converters(config))
        End If
        Dim converted As IntPtr = opencc_convert_utf8(Converters(config), str, New IntPtr(-1))
        ' Mono's ANSI strings are UTF-8, as OpenCC's are.
        StrConv = Marshal.PtrToStringAnsi(converted)
        opencc_convert_utf8_free(converted)
    End Function
End Module
