Namespace Global.SolbeLia.Interfaces.Application

    ''' <summary>
    ''' Hands out the services that a profile and its lists need, such as the DataCacheSource.
    ''' </summary>
    Public Interface IServiceContainer
        Function GetService(Of T As Class)() As T
    End Interface
End Namespace
