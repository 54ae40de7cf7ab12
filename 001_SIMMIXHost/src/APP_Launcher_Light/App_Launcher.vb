Imports System.IO

Namespace Global.APP_Launcher_Light

    ''' <summary>
    ''' Starts the installed product.
    ''' </summary>
    Public Class App_Launcher

        ''' <summary>
        ''' Starts the exe at ruta in its own folder; throws LaunchException when it cannot.
        ''' </summary>
        Public Shared Sub LaunchAPP(ruta As String, aplicacion As String, o_Internet As Object)
            Try
                Process.Start(New ProcessStartInfo(ruta) With {.WorkingDirectory = Path.GetDirectoryName(ruta), .UseShellExecute = False})
            Catch ex As Exception
                Throw New LaunchException(String.Format("No se ha podido lanzar {0} ({1}): {2}", aplicacion, ruta, ex.Message), ex)
            End Try
        End Sub

    End Class

    Public Class LaunchException
        Inherits Exception

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
