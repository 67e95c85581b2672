' WPF converter that shows an integer as uppercase hexadecimal, for example 255 as "FF", with no
' padding or prefix.
Namespace Converters
    Public Class DecToHexConverter
        Implements Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            ' Nothing passes through unchanged, so an unset source leaves the target empty.
            If value IsNot Nothing Then
                Return CInt(value).ToString("X")
            End If
            Return value
        End Function

        ''' <summary>
        ''' The edited text is handed back unchanged, as a string, not parsed into an integer.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class
End Namespace
