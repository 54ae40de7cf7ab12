Imports GarvaLia

''' <summary>
''' What the forms share: the proxy settings and the client of the company's web service.
''' </summary>
Public Module Globales

    Public proxy As New ClassProxy
    Public webDs As New wsDatos.ServicioDatos

End Module
