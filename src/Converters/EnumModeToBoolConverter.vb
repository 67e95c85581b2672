' Maps a working-mode enum to a Boolean for radio-button style bindings, where each button passes
' one member name as its converter parameter.
Imports Raltarex.Ftdi

Namespace Converters
    <Windows.Data.ValueConversion(GetType(Raltarex.Ftdi.MpsseBase.DeviceWorkingMode), GetType(Boolean))>
    Public Class EnumModeToBoolConverter
        Implements Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            ' The match compares names, ignoring case, so the parameter "spi" matches a value
            ' whose text is "Spi".
            If value IsNot Nothing AndAlso parameter IsNot Nothing Then
                Dim enumItem As String = value.ToString
                Dim enumParameter As String = parameter.ToString
                Return String.Compare(enumItem, enumParameter, True) = 0
            End If
            Return False
        End Function

        ''' <summary>
        ''' Only a checked button produces a value, parsed from the parameter into the binding's
        ''' target type.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            If value IsNot Nothing AndAlso parameter IsNot Nothing Then
                Dim enumItem As Boolean = CBool(value)
                Dim enumParameter As String = parameter.ToString
                If enumItem Then
                    Return [Enum].Parse(targetType, enumParameter, True)
                End If
            End If
            ' An unchecked button returns Nothing and does not name the mode that is still
            ' selected.
            Return Nothing
        End Function
    End Class
End Namespace
