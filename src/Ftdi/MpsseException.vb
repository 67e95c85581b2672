Namespace Ftdi
''' <summary>
''' A libMPSSE call that returned a status other than FT_OK.
''' </summary>
Public Class MpsseException
    Inherits Exception

    ''' <summary>The FT_STATUS the call returned, for example 2 for FT_DEVICE_NOT_FOUND.</summary>
    Public ReadOnly Property Status As Integer

    Public Sub New(status As Integer, functionName As String)
        MyBase.New($"{functionName} failed with FT_STATUS {status}.")
        _Status = status
    End Sub
End Class
End Namespace
