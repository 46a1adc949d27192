' Replacement for the SelloCFDI library (SelloCFDI.SelloCFDI), which no registry serves:
' only the members that XmlSellar calls, written from those calls.

Namespace SelloCFDI
    Public Class SelloCFDI
        ' The XSLT's output for the XML; "" on failure.
        Public Function ObtenerCadenaOriginal(ByVal xmlFile As String, ByVal xsltFile As String) As String
            Try
                Dim transformacion As New XslCompiledTransform()
                transformacion.Load(xsltFile)
                Using salida As New StringWriter()
                    transformacion.Transform(xmlFile, Nothing, salida)
                    Return salida.ToString()
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ' Base64 RSA signature of cadena with SHA-1; "" on failure.
        Public Function SellaCadena(ByVal keyFile As String, ByVal password As String, ByVal cadena As String) As String
            Return FirmaSAT.Sat.Firmar(keyFile, password, cadena, "SHA-1")
        End Function

        ' Base64 RSA signature of cadena with SHA-256; "" on failure.
        Public Function SellaCadena256(ByVal keyFile As String, ByVal password As String, ByVal cadena As String) As String
            Return FirmaSAT.Sat.Firmar(keyFile, password, cadena, "SHA-256")
        End Function
    End Class
End Namespace
