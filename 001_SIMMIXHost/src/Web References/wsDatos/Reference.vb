Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsDatos

    ''' <summary>
    ''' Client of the company's data web service, as a web reference makes one; its address is the
    ''' setting ServicioDatosURL.
    ''' </summary>
    <WebServiceBinding(Name:="ServicioDatosSoap", [Namespace]:="http://tempuri.org/")> _
    Partial Public Class ServicioDatos
        Inherits SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Me.Url = Global.SIMMIX_Host.My.MySettings.Default.ServicioDatosURL
        End Sub

        ''' <summary>Runs sql on the database baseDatos and returns its rows as table tabla.</summary>
        <SoapDocumentMethod("http://tempuri.org/SqlToDs", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function SqlToDs(ByVal sql As String, ByVal conEsquema As Boolean, ByVal clave As String, ByVal tabla As String, ByVal baseDatos As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("SqlToDs", New Object() {sql, conEsquema, clave, tabla, baseDatos})
            Return CType(results(0), System.Data.DataSet)
        End Function
    End Class
End Namespace
