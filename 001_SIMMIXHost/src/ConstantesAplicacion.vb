''' <summary>
''' Holds names used as the settings key, proxy identity and launched product.
''' </summary>
Public Class ConstantesAplicacion

    Public Const NOMBREAPLICACION As String = "SIMMIX_LAUNCHER"
    Public Const APLICACIONAINSTALAR As String = "SIMMIX"
    Public Const SIMMIX_API_PRODUCCION = "SIMMIX_API_PRODUCCION"

End Class
