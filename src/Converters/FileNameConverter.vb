Imports System.IO
Imports System.Text

Namespace Converters
    Public Class FileNameConverter
        Implements Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            Dim sb As New StringBuilder

            ' With no file bound, the StringBuilder stays empty and an empty string is shown.
            If value IsNot Nothing Then
                Dim fi As FileInfo = CType(value, FileInfo)
                sb.Append(fi.Name)
                sb.Append(" (")
                sb.Append(fi.Length)
                sb.Append(" bytes)")
            End If

            Return sb.ToString
        End Function

        ''' <summary>
        ''' It throws, so bindings with this converter must be one-way.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
