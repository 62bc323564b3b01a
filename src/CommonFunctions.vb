' Converts between strings and byte buffers. ChrToStr and StrToChr map each character to one byte
' and back. StrToChrDtkm packs a string as a flag byte followed by the low byte of each UTF-16
' unit. ChrToStrDtkm rebuilds the characters, using the flag as each high byte. Errors give an
' empty string or a zero-filled array rather than an exception.
Imports System.Text

Public Class CommonFunctions
    Public Shared Function ChrToStr(ByVal ChrBuf() As Byte) As String
        Try
            Dim i As Integer
            Dim ResultString As String
            ResultString = ""
            For i = 0 To ChrBuf.Length - 1
                ResultString = ResultString + Chr(ChrBuf(i))
            Next i
            Return ResultString

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function StrToChr(ByVal LcdStr As String) As Byte()
        Try
            Dim i As Integer
            Dim b As Byte
            Dim ResultChr As Byte()
            ReDim ResultChr(LcdStr.Length - 1)

            For i = 1 To LcdStr.Length
                ' An Asc value that does not fit in a byte throws, and the catch then returns a
                ' zero-filled array as long as the string.
                b = Microsoft.VisualBasic.Asc(Mid(LcdStr, i, 1))
                ResultChr(i - 1) = b
            Next

            Return ResultChr
        Catch ex As Exception
            Dim ResultChr(LcdStr.Length - 1) As Byte
            Return ResultChr
        End Try
    End Function


    '将字节数组转换成字符串
    Public Shared Function ChrToStrDtkm(ByVal ChrBuf() As Byte) As String
        Dim ResultString As String = ""
        Dim ResultChr(41) As Byte
        Dim CSize2 As Byte = 0
        Dim ChrBuf_Temp As String = ""
        Dim i As Integer
        Dim j As Integer


        ' CSize2 ends as the highest index whose byte and the byte before it are both nonzero, or
        ' stays 0 if there is none.
        For j = 1 To ChrBuf.Length - 1
            If ChrBuf(j) <> 0 And ChrBuf(j - 1) <> 0 Then
                CSize2 = j
            End If
        Next

        Try
            ' An empty buffer throws here, so the function returns "". With flag 4, the buffer {4,
            ' &H10, &H20} gives U+0410 (high byte 4), then a space (high byte forced to 0), then
            ' NULs filling the rest of the 42-byte buffer.
            If ChrBuf(0) = 0 Or ChrBuf(0) = 4 Then
                ' A buffer shorter than 21 bytes holds fewer characters; the rest stay zero.
                For j = 0 To Math.Min(39, (ChrBuf.Length - 2) * 2) Step 2
                    If Not (ChrBuf(j / 2) = 0 And ChrBuf(j / 2 + 1) = 0) Then
                        If ChrBuf(j / 2 + 1) = &H20 Then
                            ResultChr(j + 1) = &H0
                            ResultChr(j) = ChrBuf(j / 2 + 1)
                        Else
                            ResultChr(j + 1) = ChrBuf(0)
                            ResultChr(j) = ChrBuf(j / 2 + 1)
                        End If
                    End If
                Next
                ResultChr(CSize2 * 2 + 1) = 0
                ResultString = Encoding.Unicode.GetString(ResultChr)
                Return ResultString
            Else
                ' Any other flag value treats the whole buffer as plain bytes, flag included.
                For i = 0 To ChrBuf.Length - 1
                    ResultString = ResultString + Chr(ChrBuf(i))
                Next i
                Return ResultString
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '将字符串转换成字节数组
    Public Shared Function StrToChrDtkm(ByVal LcdStr As String) As Byte()
        Dim i As Integer
        Dim ResultChr1() As Byte
        Dim ResultChr() As Byte

        Try
            If LcdStr <> "" Then
                UserFuncStrLength = LcdStr.Length
                ' Index 0 holds the flag, so the array is one longer than the string. For U+0410
                ' followed by a space, GetBytes gives {&H10, 4, &H20, 0} and the result is {4,
                ' &H10, &H20}.
                ReDim ResultChr(LcdStr.Length)
                ReDim ResultChr1(LcdStr.Length - 1)


                ResultChr1 = Encoding.Unicode.GetBytes(LcdStr)
                ' The flag is 4 when any character's high byte is 4, else 0. Any high byte other
                ' than 4 is dropped.
                For i = 0 To ResultChr1.Length - 1 Step 2
                    ResultChr(i / 2 + 1) = ResultChr1(i)
                    If ResultChr1(i + 1) = 4 Then
                        ResultChr(0) = 4
                    End If
                Next

                Return ResultChr
            Else
                ' For an empty string this makes a zero-length array.
                ReDim ResultChr(LcdStr.Length - 1)
                Return ResultChr
            End If
        Catch ex As Exception
            ReDim ResultChr(LcdStr.Length - 1)
            Return ResultChr
        End Try

    End Function

  
End Class
