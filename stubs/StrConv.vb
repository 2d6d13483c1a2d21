' Stand-in of StrConv for Mono, whose Visual Basic run-time can't convert between simplified and
' traditional Chinese: those two go through OpenCC, every other conversion is handed on.
Imports System.Runtime.InteropServices

Module ChineseStrConv
    Private Const OpenCC As String = "libopencc.so.1.1"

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
        Dim converter As IntPtr = opencc_open(config)
        Dim converted As IntPtr = opencc_convert_utf8(converter, str, New IntPtr(-1))
        ' Mono's ANSI strings are UTF-8, as OpenCC's are.
        StrConv = Marshal.PtrToStringAnsi(converted)
        opencc_convert_utf8_free(converted)
        opencc_close(converter)
    End Function
End Module
