Imports System.Net.Http

Public Class Test_FileModified
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim oHTTP As New HttpClient()
        Dim oRequest As New HttpRequestMessage(HttpMethod.Head, "http://downloads.example/download/setup4.msi")
        Dim oResponse As HttpResponseMessage = oHTTP.SendAsync(oRequest).Result
        Dim dModified As DateTime = oResponse.Content.Headers.LastModified.Value.DateTime
        Response.Write(dModified)


    End Sub

End Class
