Namespace InstanceHelpers
    ''' <summary>
    ''' Hands each thread its own instance of T, made on the thread's first GetInstance call.
    ''' </summary>
    Friend NotInheritable Class ThreadLocalInstance(Of T As New)
        Private ReadOnly _instance As New Threading.ThreadLocal(Of T)(Function() New T())

        Friend Function GetInstance() As T
            Return _instance.Value
        End Function
    End Class
End Namespace
