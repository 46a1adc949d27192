' Replacement for the FirmaSAT library (FirmaSAT.Sat, FirmaSAT.General), which no registry serves:
' only the members that XmlSellar calls, written from those calls. Keys and signatures through BouncyCastle.

Namespace FirmaSAT
    Public NotInheritable Class General
        Friend Const ErrorArchivo As Integer = 1
        Friend Const ErrorPassword As Integer = 2
        Friend Const ErrorLlaveAjena As Integer = 3
        Friend Const ErrorXml As Integer = 4
        Friend Shared mLastError As String = ""

        ''' <summary>
        ''' This stub always returns 100, whereas FirmaSAT reports the version of its installed core
        ''' library.
        ''' </summary>
        Public Shared Function Version() As Integer
            Return 100
        End Function

        Public Shared Function LastError() As String
            Return mLastError
        End Function

        Public Shared Function ErrorLookup(ByVal code As Integer) As String
            Select Case code
                Case 0 : Return "OK"
                Case ErrorArchivo : Return "No se puede leer el archivo"
                Case ErrorPassword : Return "La contraseña de la llave privada no es correcta"
                Case ErrorLlaveAjena : Return "La llave privada no corresponde al certificado"
                Case ErrorXml : Return "No se puede procesar el XML"
                Case Else : Return "Error desconocido " & code
            End Select
        End Function
    End Class

    Public NotInheritable Class Sat
        Public Shared Function CheckKeyAndCert(ByVal keyFile As String, ByVal password As String, ByVal certFile As String) As Integer
            Dim certificado As X509Certificate = LeerCertificado(certFile)
            If certificado Is Nothing Then Return General.ErrorArchivo
            Dim codigo As Integer
            Dim llave As RsaPrivateCrtKeyParameters = LeerLlave(keyFile, password, codigo)
            If llave Is Nothing Then Return codigo
            If Not CType(certificado.GetPublicKey(), RsaKeyParameters).Modulus.Equals(llave.Modulus) Then
                General.mLastError = General.ErrorLookup(General.ErrorLlaveAjena)
                Return General.ErrorLlaveAjena
            End If
            Return 0
        End Function

        Public Shared Function GetCertAsString(ByVal certFile As String) As String
            Dim certificado As X509Certificate = LeerCertificado(certFile)
            If certificado Is Nothing Then Return ""
            Return Convert.ToBase64String(certificado.GetEncoded())
        End Function

        Public Shared Function GetCertNumber(ByVal certFile As String) As String
            Dim certificado As X509Certificate = LeerCertificado(certFile)
            If certificado Is Nothing Then Return ""
            Return Encoding.ASCII.GetString(certificado.SerialNumber.ToByteArrayUnsigned())
        End Function

        Public Shared Function MakePipeStringFromXml(ByVal xmlFile As String) As String
            Dim documento As XmlDocument = LeerXml(xmlFile)
            If documento Is Nothing Then Return ""
            Return CadenaOriginal(documento)
        End Function

        Public Shared Function MakeDigestFromXml(ByVal xmlFile As String) As String
            Dim documento As XmlDocument = LeerXml(xmlFile)
            If documento Is Nothing Then Return ""
            Dim resultado As Byte() = DigestUtilities.CalculateDigest(Algoritmo(documento), Encoding.UTF8.GetBytes(CadenaOriginal(documento)))
            Return BitConverter.ToString(resultado).Replace("-", "").ToLowerInvariant()
        End Function

        Public Shared Function MakeSignatureFromXml(ByVal xmlFile As String, ByVal keyFile As String, ByVal password As String) As String
            Dim documento As XmlDocument = LeerXml(xmlFile)
            If documento Is Nothing Then Return ""
            Return Firmar(keyFile, password, CadenaOriginal(documento), Algoritmo(documento))
        End Function

        Public Shared Function SignXml(ByVal outFile As String, ByVal inFile As String, ByVal keyFile As String, ByVal password As String, ByVal certFile As String) As Integer
            Dim codigo As Integer = CheckKeyAndCert(keyFile, password, certFile)
            If codigo <> 0 Then Return codigo
            Dim documento As XmlDocument = LeerXml(inFile)
            If documento Is Nothing Then Return General.ErrorXml
            Dim nombres As String() = AtributosSello(documento)
            Dim raiz As XmlElement = documento.DocumentElement
            raiz.SetAttribute(nombres(2), GetCertNumber(certFile))
            raiz.SetAttribute(nombres(1), GetCertAsString(certFile))
            raiz.SetAttribute(nombres(0), Firmar(keyFile, password, CadenaOriginal(documento), Algoritmo(documento)))
            Try
                documento.Save(outFile)
            Catch ex As Exception
                General.mLastError = ex.Message
                Return General.ErrorArchivo
            End Try
            Return 0
        End Function

        ' Base64 RSA signature of cadena; "" with LastError on failure. SelloCFDI's replacement uses it too.
        Friend Shared Function Firmar(ByVal keyFile As String, ByVal password As String, ByVal cadena As String, ByVal algoritmo As String) As String
            Dim codigo As Integer
            Dim llave As RsaPrivateCrtKeyParameters = LeerLlave(keyFile, password, codigo)
            If llave Is Nothing Then Return ""
            Dim firmante As ISigner = SignerUtilities.GetSigner(algoritmo & "withRSA")
            firmante.Init(True, llave)
            Dim datos As Byte() = Encoding.UTF8.GetBytes(cadena)
            firmante.BlockUpdate(datos, 0, datos.Length)
            Return Convert.ToBase64String(firmante.GenerateSignature())
        End Function

        Private Shared Function LeerCertificado(ByVal certFile As String) As X509Certificate
            Try
                Return New X509CertificateParser().ReadCertificate(File.ReadAllBytes(certFile))
            Catch ex As Exception
                General.mLastError = General.ErrorLookup(General.ErrorArchivo) & " " & certFile & ": " & ex.Message
                Return Nothing
            End Try
        End Function

        Private Shared Function LeerLlave(ByVal keyFile As String, ByVal password As String, ByRef codigo As Integer) As RsaPrivateCrtKeyParameters
            Dim datos As Byte()
            Try
                datos = File.ReadAllBytes(keyFile)
            Catch ex As Exception
                codigo = General.ErrorArchivo
                General.mLastError = General.ErrorLookup(codigo) & " " & keyFile & ": " & ex.Message
                Return Nothing
            End Try
            Try
                Return CType(PrivateKeyFactory.DecryptKey(If(password, "").ToCharArray(), datos), RsaPrivateCrtKeyParameters)
            Catch ex As Exception
                codigo = General.ErrorPassword
                General.mLastError = General.ErrorLookup(codigo)
                Return Nothing
            End Try
        End Function

        Private Shared Function LeerXml(ByVal xmlFile As String) As XmlDocument
            Try
                Dim documento As New XmlDocument()
                documento.Load(xmlFile)
                Return documento
            Catch ex As Exception
                General.mLastError = General.ErrorLookup(General.ErrorXml) & ": " & ex.Message
                Return Nothing
            End Try
        End Function

        ' Sello, certificado and número de certificado attribute names by the kind of document, as XmlSellar picks them.
        Private Shared Function AtributosSello(ByVal documento As XmlDocument) As String()
            If documento.DocumentElement.LocalName = "Retenciones" Then Return {"Sello", "Cert", "NumCert"}
            If documento.OuterXml.Contains("cfdv33.xsd") Then Return {"Sello", "Certificado", "NoCertificado"}
            Return {"sello", "certificado", "noCertificado"}
        End Function

        Private Shared Function Algoritmo(ByVal documento As XmlDocument) As String
            Return If(documento.OuterXml.Contains("cfdv33.xsd"), "SHA-256", "SHA-1")
        End Function

        ' The cadena original by the rule of the XSLT files: "||", each non-empty attribute value in document order,
        ' whitespace-normalised and separated by "|", leaving out xsi:schemaLocation and the seal's own attributes, then "||".
        Private Shared Function CadenaOriginal(ByVal documento As XmlDocument) As String
            Dim sello As String() = AtributosSello(documento)
            Dim valores As New List(Of String)
            For Each elemento As XmlElement In documento.SelectNodes("//*")
                For Each atributo As XmlAttribute In elemento.Attributes
                    Dim valor As String = String.Join(" ", atributo.Value.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
                    If valor <> "" AndAlso atributo.Name <> sello(0) AndAlso atributo.Name <> sello(1) AndAlso atributo.NamespaceURI <> "http://www.w3.org/2000/xmlns/" AndAlso
                       Not (atributo.LocalName = "schemaLocation" AndAlso atributo.NamespaceURI = "http://www.w3.org/2001/XMLSchema-instance") Then
                        valores.Add(valor)
                    End If
                Next
            Next
            Return "||" & String.Join("|", valores) & "||"
        End Function
    End Class
End Namespace
