Imports System.Windows.Controls

Namespace Validation
''' <summary>
''' WPF binding validation rule that accepts a whole-number buffer size from 1 to 65536.
''' </summary>
Public Class BufferSizeValidator
    Inherits ValidationRule
    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As ValidationResult
        Dim tempResult As Integer
        ' 2 ^ 16 is 65536, so the accepted range is 1 to 65536 inclusive; non-integer text fails
        ' TryParse.
        If Integer.TryParse(value.ToString, tempResult) AndAlso 0 < tempResult AndAlso tempResult <= 2 ^ 16 Then
            ' A valid result carries no error content.
            Return New ValidationResult(True, Nothing)
        End If
        ' Returned for any rejected input, such as "0", "70000" or "abc".
        Return New ValidationResult(False, "Please enter a number between 1 and 2^16")
    End Function
End Class
End Namespace
