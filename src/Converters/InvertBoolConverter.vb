' Two-way WPF converter that negates a Boolean in both directions, for example to disable a
' control while a flag is set.
Namespace Converters
    Public Class InvertBoolConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            Return Not CType(value, Boolean)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            ' Negation is its own inverse, so ConvertBack matches Convert exactly.
            Return Not CType(value, Boolean)
        End Function
    End Class
End Namespace
