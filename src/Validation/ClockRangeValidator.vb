' WPF validation rule for the programming clock field that rejects whole numbers below zero or
' above the SPI maximum frequency.
Namespace Validation
    Public Class ClockRangeValidator
        Inherits Windows.Controls.ValidationRule

        Public Overrides Function Validate(value As Object, cultureInfo As Globalization.CultureInfo) As Windows.Controls.ValidationResult

            Dim input As Integer
            ' Text that is not a whole number skips the range check and is reported valid, so
            ' "abc" passes while "-5" fails.
            If Integer.TryParse(value.ToString, input) Then
                If input < 0 OrElse input > Ftdi.MpsseSpi.MAX_SPI_FREQUENCY Then
                    Return New Windows.Controls.ValidationResult(False, "The programming clock could not exceed the 30MHz or less than 0Hz")
                End If
            End If

            Return New Windows.Controls.ValidationResult(True, Nothing)
        End Function

    End Class
End Namespace
