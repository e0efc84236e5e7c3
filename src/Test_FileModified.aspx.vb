Imports System.Net.Http

''' <summary>
''' Page code-behind that reads the last-modified time of a remote file and writes it to the
''' response.
''' </summary>
Public Class Test_FileModified
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A HEAD request returns only headers, and .Result blocks the page until the response
        ' arrives.
        Using oHTTP As New HttpClient()
            Dim oRequest As New HttpRequestMessage(HttpMethod.Head, "http://downloads.example/download/setup4.msi")
            Using oResponse As HttpResponseMessage = oHTTP.SendAsync(oRequest).Result
                ' Last-Modified is an optional header, so when it is absent nothing is written to
                ' the page.
                If oResponse.Content IsNot Nothing AndAlso oResponse.Content.Headers.LastModified.HasValue Then
                    Dim dModified As DateTime = oResponse.Content.Headers.LastModified.Value.DateTime
                    Response.Write(dModified)
                End If
            End Using
        End Using


    End Sub

End Class
