Namespace AppHost
    Friend Module ThreadLocalHelpers
        ''' <summary>
        ''' Each thread gets its own T, made with New on that thread's first read of Instance.
        ''' </summary>
        Friend NotInheritable Class PerThreadInstance(Of T As New)
            Private ReadOnly _instances As New System.Threading.ThreadLocal(Of T)(Function() New T())

            Friend ReadOnly Property Instance() As T
                Get
                    Return _instances.Value
                End Get
            End Property
        End Class
    End Module
End Namespace
