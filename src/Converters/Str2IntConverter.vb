' WPF converter for integer text boxes: it shows the source value as it is and parses the edited
' text back into an Int32.
Namespace Converters
    Public Class Str2IntConverter
        Implements Windows.Data.IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Dim s As String = value.ToString
            ' Empty text returns Nothing and is not parsed.
            If Not String.IsNullOrEmpty(s) Then
                Return Int32.Parse(s)
            End If
            Return Nothing
        End Function
    End Class
End Namespace
