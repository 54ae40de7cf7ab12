Namespace Global.Instalador_Light

    ''' <summary>
    ''' The product, the folder it is installed in (ending in a separator) and its version.
    ''' </summary>
    Public Class EntornoInstalacionModel
        Public Property producto As String
        Public Property pathLocal As String
        Public Property version As String
    End Class

End Namespace
