' Converts a byte list to space-separated two-digit hex text for display, and parses edited text
' back into bytes.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace Converters
    <Windows.Data.ValueConversion(GetType(String), GetType(List(Of Byte)))>
    Public Class HexStringToArrayConverter
        Implements Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            Dim data As List(Of Byte) = CType(value, List(Of Byte))
            If data.Count > 0 Then
                Dim strBuilder As New System.Text.StringBuilder
                For i As Integer = 0 To data.Count - 1
                    ' Each byte is padded to two uppercase digits, so {10, 255} becomes "0A FF "
                    ' before the last step.
                    strBuilder.Append(System.Convert.ToString(data(i), 16).ToUpper.PadLeft(2, "0"c))
                    strBuilder.Append(" ")
                Next
                ' This removes the trailing space added after the final byte; the Count check
                ' above guarantees there is one to remove.
                strBuilder.Remove(strBuilder.Length - 1, 1)
                Return strBuilder.ToString
            End If
            Return String.Empty
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            ' Trimming does not affect the result, because the regex scans past anything that is
            ' not hex.
            Dim hexInput As String = value.ToString.Trim()
            Dim res As New List(Of Byte)
            ' Pairs are taken left to right without overlap, so "0AFF" gives {0x0A, 0xFF}, "ABC"
            ' gives {0xAB} and drops the "C", and "A B" gives no bytes.
            Dim re = New Regex("[0-9A-Fa-f]{2}")
            Dim matches As MatchCollection = re.Matches(hexInput)
            For Each match As Match In matches
                res.Add(System.Convert.ToByte(match.ToString, 16))
            Next
            Return res
        End Function
    End Class
End Namespace
