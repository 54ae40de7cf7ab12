Namespace Global.Instalador_Light

    ''' <summary>
    ''' The installer's file manager; the launcher holds its single instance.
    ''' </summary>
    Public Class FicherosManager
        Public Shared ReadOnly Instance As New FicherosManager

        Private Sub New()
        End Sub
    End Class

End Namespace
