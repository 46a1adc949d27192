Namespace Modulo
    Public Class Modulo

#Region "Inicialización de variables"
        ''' <summary>
        ''' Lee CadenaCFDI (pares Nombre=Valor separados por |, el nombre sin importar mayúsculas) en las variables de XmlSellar.
        ''' </summary>
        Public Sub inicializaVariables(ByVal CadenaCFDI As String, ByRef CFDSDK As Boolean, ByRef IDSesion As String, ByRef Accion As String,
                                       ByRef User As String, ByRef pwd As String, ByRef RutaCer As String, ByRef RutaKey As String,
                                       ByRef PwdKey As String, ByRef PwdPfx As String, ByRef Rfc As String, ByRef Fecha As String,
                                       ByRef Uuid As String, ByRef RutaArchivo As String, ByRef ModoPruebas As Boolean, ByRef ack As String,
                                       ByRef CodigoError As String, ByRef DescripcionError As String, ByRef UuidArray() As String,
                                       ByRef Token As String, ByRef Cuenta As String, ByRef RutaArchivoOut As String,
                                       ByRef GuardaArchivo As Boolean, ByRef UsarFirmaSat As Boolean, ByRef Guardarlog As Boolean,
                                       ByRef RutaArchivoAddenda As String, ByRef RutaXMLCFDI As String, ByRef RFCReceptor As String,
                                       ByRef Total As String, ByRef TiempoEspera As Integer)
            ' Keys compare without regard to case, so "rutacer=" fills RutaCer. A name that
            ' appears twice keeps the later value.
            Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' A Nothing string is read as empty. That gives one empty piece, so every output takes
            ' its default.
            For Each par As String In If(CadenaCFDI, "").Split("|"c)
                Dim pos As Integer = par.IndexOf("=")
                ' Only the first "=" splits, so "Total=1=2" gives Total "1=2". A piece with no
                ' "=", or one that starts with "=", is dropped. The name is trimmed, but the value
                ' keeps its spaces.
                If pos > 0 Then valores(par.Substring(0, pos).Trim()) = par.Substring(pos + 1)
            Next

            CFDSDK = Logico(valores, "CFDSDK")
            IDSesion = Texto(valores, "IDSesion")
            Accion = Texto(valores, "Accion")
            User = Texto(valores, "User")
            pwd = Texto(valores, "pwd")
            RutaCer = Texto(valores, "RutaCer")
            RutaKey = Texto(valores, "RutaKey")
            PwdKey = Texto(valores, "PwdKey")
            PwdPfx = Texto(valores, "PwdPfx")
            Rfc = Texto(valores, "Rfc")
            Fecha = Texto(valores, "Fecha")
            Uuid = Texto(valores, "Uuid")
            RutaArchivo = Texto(valores, "RutaArchivo")
            ModoPruebas = Logico(valores, "ModoPruebas")
            ' ack, CodigoError and DescripcionError are always reset to empty, whatever the string
            ' holds, so each call starts with no error.
            ack = ""
            CodigoError = ""
            DescripcionError = ""
            ' An absent or empty UuidArray gives an empty array rather than one empty element.
            ' Otherwise the value is split on commas without trimming, so "A1,B2,C3" gives three
            ' entries.
            UuidArray = If(Texto(valores, "UuidArray") = "", New String() {}, Texto(valores, "UuidArray").Split(","c))
            Token = Texto(valores, "Token")
            Cuenta = Texto(valores, "Cuenta")
            RutaArchivoOut = Texto(valores, "RutaArchivoOut")
            GuardaArchivo = Logico(valores, "GuardaArchivo")
            UsarFirmaSat = Logico(valores, "UsarFirmaSat")
            Guardarlog = Logico(valores, "Guardarlog")
            RutaArchivoAddenda = Texto(valores, "RutaArchivoAddenda")
            RutaXMLCFDI = Texto(valores, "RutaXMLCFDI")
            RFCReceptor = Texto(valores, "RFCReceptor")
            Total = Texto(valores, "Total")
            ' TryParse sets TiempoEspera to 0 when the value is absent or not an integer, so an
            ' earlier value is never kept.
            Integer.TryParse(Texto(valores, "TiempoEspera"), TiempoEspera)
        End Sub

        ''' <summary>
        ''' A missing name gives "" rather than Nothing, so callers can compare and concatenate the
        ''' result without a null check.
        ''' </summary>
        Private Function Texto(ByVal valores As Dictionary(Of String, String), ByVal nombre As String) As String
            Dim valor As String = Nothing
            Return If(valores.TryGetValue(nombre, valor), valor, "")
        End Function

        ''' <summary>
        ''' Only the text "True", in any case and after trimming, counts as true. "1", "yes" or an
        ''' absent name all give False.
        ''' </summary>
        Private Function Logico(ByVal valores As Dictionary(Of String, String), ByVal nombre As String) As Boolean
            Return String.Equals(Texto(valores, nombre).Trim(), "True", StringComparison.OrdinalIgnoreCase)
        End Function
#End Region

#Region "Archivos de texto"
        ''' <summary>
        ''' Escribe texto en el archivo ruta, reemplazando lo que tenía; si no se puede, deja el motivo en errorArchivo.
        ''' </summary>
        Public Sub ConstruirArchivoTexto(ByVal ruta As String, ByVal texto As String, ByRef errorArchivo As String)
            ' On failure errorArchivo gets the exception message. On success it is left as it was,
            ' so a caller that reuses the variable must clear it first.
            Try
                File.WriteAllText(ruta, texto)
            Catch ex As Exception
                errorArchivo = ex.Message
            End Try
        End Sub
#End Region

    End Class
End Namespace
