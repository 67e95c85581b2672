' One-way WPF converter that turns a config action value into the label shown in lists.
Namespace Converters
    Public Class ConfigActionConverter
        Implements Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            ' The bound value must be a ConfigActions member; any member not listed below shows as
            ' an empty string instead of failing.
            Select Case CType(value, Raltarex.Ftdi.MpsseBase.ConfigActions)
                Case Raltarex.Ftdi.MpsseBase.ConfigActions.Read
                    Return "Read"
                Case Raltarex.Ftdi.MpsseBase.ConfigActions.Write
                    Return "Write"
                Case Raltarex.Ftdi.MpsseBase.ConfigActions.WriteRead
                    Return "Write&Read"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' It throws, so any binding using this converter must be one-way.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
