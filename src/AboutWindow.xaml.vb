' Shows the About dialog: the Version property reports the running assembly's version, and on load
' the window fills its rich text box with a single-paragraph flow document holding resource text
' and shows a square 150-pixel logo.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class AboutWindow

    Public ReadOnly Property Version As String
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.ToString
        End Get
    End Property

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs)

        ' create flowdocument
        Dim flowdoc As FlowDocument = New FlowDocument()

        ' create paragraph
        Dim para As Paragraph = New Paragraph()
        ' A zero margin stops the paragraph from taking FlowDocument's default spacing above the
        ' text.
        para.Margin = New Thickness(0)

        logo.Source = New Imaging.BitmapImage(New Uri("Program%20Files/about-logo.png", UriKind.Relative))
        logo.Width = 150
        para.Inlines.Add(My.Resources.ScriptHelloWorld())
        ' The height is copied from the width, so changing the width alone keeps the logo square.
        logo.Height = logo.Width

        flowdoc.Blocks.Add(para)
        rtb.Document = flowdoc

    End Sub

End Class
