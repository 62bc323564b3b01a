Option Strict On
Imports System.Runtime.CompilerServices
Module Mdl_Extensions

    ''' <summary>
    ''' Can this string be parsed as a 4 byte integer
    ''' </summary>
    ''' <param name="value">Input string</param>
    ''' <returns>True when the string can be parsed as an integer</returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function IsInteger(value As String) As Boolean
        ' Null and empty return False before parsing. TryParse uses the current culture and
        ' accepts surrounding white space and a leading sign, so " -5 " counts as an integer.
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Dim dummy = 0
        Return Integer.TryParse(value, dummy)
    End Function

    ''' <summary>
    ''' Can this string be parsed as a 2 byte integer
    ''' </summary>
    ''' <param name="value">Input string</param>
    ''' <returns>True when the string can be parsed as a 2 byte integer</returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function IsUShort(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Dim dummy As UInt16 = 0
        ' Negative values and values above 65535 return False. Example: "70000" is a valid integer
        ' but not a UShort.
        Return UInt16.TryParse(value, dummy)
    End Function

    ''' <summary>
    ''' Can this string be parsed as a 4 byte integer
    ''' </summary>
    ''' <param name="value">Input string</param>
    ''' <returns>True when the string can be parsed as a 4-byte integer (unsigned)</returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function IsUint32(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Dim dummy As UInt32 = 0
        ' Negative values and values above 4294967295 return False.
        Return UInt32.TryParse(value, dummy)
    End Function

End Module
