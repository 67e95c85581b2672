' Two-way WPF converter between an integer and its binary text, padded to at least eight digits,
' for example 5 to "00000101".
Namespace Converters
    Public Class BinToDecConverter
        Implements Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            ' Values above 255 give more than eight digits; negative values give the full 32-bit
            ' two's-complement form.
            Return System.Convert.ToString(CInt(value), 2).PadLeft(8, "0"c)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            Return System.Convert.ToInt32(value.ToString(), 2)
        End Function
    End Class
End Namespace
