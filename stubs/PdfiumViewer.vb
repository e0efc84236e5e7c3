' Stand-in for PdfiumViewer.PdfDocument, which no registry serves here. Only the members ObbeLia
' calls: a page is rendered through Debian's poppler-utils (pdftoppm), so an uploaded PDF floor
' plan really becomes an image.
Imports System.Drawing

Namespace PdfiumViewer

    Public Class PdfDocument
        Implements IDisposable
        Private ReadOnly sPath As String

        Private Sub New(sPath As String)
            Me.sPath = sPath
        End Sub

        Public Shared Function Load(sPath As String) As PdfDocument
            If Not IO.File.Exists(sPath) Then Throw New IO.FileNotFoundException("PDF not found", sPath)
            Return New PdfDocument(sPath)
        End Function

        ' Renders page (0-based) at the given DPI.
        Public Function Render(iPage As Integer, dpiX As Single, dpiY As Single, forPrinting As Boolean) As Image
            Dim sPrefix = IO.Path.Combine(IO.Path.GetTempPath(), "pdfpage_" & Guid.NewGuid().ToString("N"))
            Dim psi As New Diagnostics.ProcessStartInfo("pdftoppm", String.Format("-png -singlefile -f {0} -l {0} -rx {1} -ry {2} ""{3}"" ""{4}""", iPage + 1, CInt(dpiX), CInt(dpiY), sPath, sPrefix))
            psi.UseShellExecute = False
            psi.RedirectStandardError = True
            Using p = Diagnostics.Process.Start(psi)
                Dim sErr = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("pdftoppm failed: " & sErr)
            End Using
            Dim bytes = IO.File.ReadAllBytes(sPrefix & ".png")
            IO.File.Delete(sPrefix & ".png")
            Return Image.FromStream(New IO.MemoryStream(bytes))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
