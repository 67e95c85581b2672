Namespace Ftdi
''' <summary>
''' A named script: the channel configurations of its steps, in step order.
''' </summary>
Public Class FtScript
    Public ReadOnly Property Title As String
    Public ReadOnly Property Configs As MpsseBase()

    Public Sub New(title As String, configs As MpsseBase())
        _Title = title
        _Configs = configs
    End Sub

    ''' <summary>The script selector shows the title.</summary>
    Public Overrides Function ToString() As String
        Return Title
    End Function
End Class
End Namespace
