' Dialog holding a script step's delay, action and comment; the button sets DialogResult to True.
Imports System.Windows

Public Class ScriptParamsWindow
    Public Property ConfigDelay As Integer = 0
    Public Property ConfigAction As Integer = 0
    Public Property ConfigComment As String = ""

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
