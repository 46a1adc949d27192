Imports SelloCFDI
Imports FirmaSAT
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports Log.Service.Manager
Imports Log.Service.Contract.Constants

Namespace MelnoNo
    ''' <summary>
    ''' Seals CFDI and retenciones XML files by one of two routes. SelloFirmaSAT uses FirmaSAT for
    ''' every step. SelloSCP uses SelloCFDI for the original string and the signature. Both first
    ''' check the certificate serial against an encoded license file beside the executable. Neither
    ''' method returns a value or catches exceptions from reading files or loading XML. A failure
    ''' they detect is reported only as a non-empty DescripcionError, which each method clears on
    ''' entry.
    ''' </summary>
    Public NotInheritable Class XmlSellar

#Region "Atributos"
        Private mUser, mpwd, mAccion As String
        ''' <summary>
        ''' Certificate path. It supplies the serial checked against the license file and the base64
        ''' certificate written into the document.
        ''' </summary>
        Public mRutaCer As String
        ''' <summary>
        ''' Private key path and its password, passed unchanged to every FirmaSAT and SelloCFDI
        ''' signing call. The trace files never receive the password; SelloSCP writes a row of
        ''' asterisks in its place.
        ''' </summary>
        Private mRutaKey, mPwdKey, mPwdPfx As String
        Private mUuidArray() As String
        Private mUuid, mRfc, mRFCReceptor, mTotal As String
        Private mPfx() As Byte
        Private mack As String
        Private mCodigoError As String
        Private mDescripcionError As String
        Private mtext As String
        Private mFecha As String
        Private mSelloCancelacion As Byte()
        Private vfhHilo As System.Threading.Thread
        Private vfbContinuidadHilo As Boolean
        Private vfoFecha As DateTime
        Private fic As String
        ''' <summary>
        ''' Input XML path. Both sealing methods rewrite this file in place before signing, because
        ''' the FirmaSAT and SelloCFDI calls read the document from disk rather than from memory.
        ''' </summary>
        Private mRutaArchivo, mRutaArchivoAddenda As String
        Private mRutaXMLCFDI As String
        Private mModoPruebas As Boolean
        Private m_Success As Boolean
        Private Modulo As New Modulo.Modulo
        Private mToken As String
        Private mCuenta As String
        Private mGuardaArchivo, mUsarFirmaSat As Boolean
        ''' <summary>
        ''' When True, the signed output goes to mRutaArchivoOut. When False, it goes to a .xml file
        ''' next to the input.
        ''' </summary>
        Private mCFDSDK As Boolean
        ''' <summary>
        ''' Gates most Log_*.txt diagnostic files and the extra _log entries that hold the original
        ''' string, the seal and the certificate.
        ''' </summary>
        Private mGuardarlog As Boolean
        Private mRutaArchivoOut As String
        Private mLog As String
        Private mIDSesion As String
        Private mRutaTimbrarPruebas, mRutaTimbrarProd As String
        Private mRutaCancelaPruebas, mRutaCancelaProd As String
        Private mRutaRetTimbrarPruebas, mRutaRetTimbrarProd As String
        Private TiempoEspera As Integer
#End Region

#Region "Propiedades"
        Public Property Ack() As String
            Get
                Return mack
            End Get
            Set(ByVal value As String)
                mack = value
            End Set
        End Property

        Public Property CodigoError() As String
            Get
                Return mCodigoError
            End Get
            Set(ByVal value As String)
                mCodigoError = value
            End Set
        End Property

        ''' <summary>
        ''' Empty after a sealing method means it reached its success path. Any detected failure
        ''' leaves a description here, often with the FirmaSAT LastError or ErrorLookup text
        ''' appended.
        ''' </summary>
        Public Property DescripcionError() As String
            Get
                Return mDescripcionError
            End Get
            Set(ByVal value As String)
                mDescripcionError = value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return mtext
            End Get
            Set(ByVal value As String)
                mtext = value
            End Set
        End Property

        Public Property Log() As String
            Get
                Return mLog
            End Get
            Set(ByVal value As String)
                mLog = value
            End Set
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Shared logger. Every entry in this class uses LogMessageType.Error, including
        ''' informational ones such as the FirmaSAT version and the traced original string.
        ''' </summary>
        Private _log As LogManager = LogManager.Instance

        ''' <summary>
        ''' Output alphabet for fnDesEncriptarCaracter. A character's computed position selects its
        ''' replacement from this string.
        ''' </summary>
        Private _pb As String = "C~U.IHw_-ZbKxrDFJRAl9NvLV|72y4#WO^ujdnG3+&Bh=1$X%gpikasS65:Q8zTcotEe0MfmYqP"
        ''' <summary>
        ''' Input alphabet for fnDesEncriptarCaracter. An encoded character is located by its index
        ''' here, and characters not present in it are copied through unchanged.
        ''' </summary>
        Private _pe As String = "+p&Q4HT~mURkXin7wqD.gBI0K_hcfW%x-Zl59=svb#VFJY^$tSodG13aL6AueCrO8jM:E|NPy2z"

        ''' <summary>
        ''' The input string and every field the sealing methods read (paths, key password, flags,
        ''' output path) are handed to Modulo.inicializaVariables. SelloFirmaSAT and SelloSCP depend
        ''' on that call having filled these fields.
        ''' </summary>
        Sub New(ByVal CadenaCFDI As String)

            Modulo.inicializaVariables(CadenaCFDI, mCFDSDK, mIDSesion, mAccion, mUser, mpwd, mRutaCer, mRutaKey, mPwdKey, mPwdPfx, mRfc, mFecha, mUuid, mRutaArchivo, mModoPruebas, mack, mCodigoError, mDescripcionError,
                                       mUuidArray, mToken, mCuenta, mRutaArchivoOut, mGuardaArchivo, mUsarFirmaSat, mGuardarlog, mRutaArchivoAddenda, mRutaXMLCFDI, mRFCReceptor, mTotal, TiempoEspera)
            fic = Application.StartupPath & "\MelnoNo.txt"
            mLog = ""

        End Sub
#End Region

#Region "Método para sellar archivo con firma.SAT de SAT"
        ''' <summary>
        ''' FirmaSAT route. Validates key and certificate, checks the license file, writes the
        ''' serial and base64 certificate into the input file, then lets SignXml produce the signed
        ''' file at the output path. Both attributes must be on disk first, since
        ''' MakePipeStringFromXml, MakeSignatureFromXml and SignXml all read the file rather than
        ''' the in-memory text.
        ''' </summary>
        Public Sub SelloFirmaSAT()

            Dim errCodeOrAppErrEx As Integer
            Dim errCodeOrAppErrKeyCert As Integer
            Dim RutaArchivoXSLT As String
            Dim CadenaOriginal, DigestValue As String
            Dim Archivo_Xml As String = ""
            mDescripcionError = ""
            Dim Otrolog, RutaArchivoXML As String
            ' Start timestamp in the culture's general date and time format. It is written to
            ' Log_inicioSellarFirmaSAT.txt before any check, so it appears even when sealing later
            ' fails.
            Dim Fecha As String = String.Format("{0:G}", Date.Now())
            Dim RutaArchivoXMLOut As String
            Otrolog = Application.StartupPath & "\Log_inicioSellarFirmaSAT.txt"
            Modulo.ConstruirArchivoTexto(Otrolog, Fecha, "")
            RutaArchivoXML = mRutaArchivo
            Archivo_Xml = File.ReadAllText(RutaArchivoXML)
            'PL-113191
            If mCFDSDK = True Then
                RutaArchivoXMLOut = mRutaArchivoOut
            Else
                RutaArchivoXMLOut = Path.GetDirectoryName(RutaArchivoXML) & "\" & Path.GetFileNameWithoutExtension(RutaArchivoXML) & ".xml"
            End If

            ' Zero means the key, its password and the certificate are valid together. Any other
            ' code skips all sealing and is turned into text by ErrorLookup in the final Else.
            errCodeOrAppErrKeyCert = FirmaSAT.Sat.CheckKeyAndCert(mRutaKey, mPwdKey, mRutaCer)

            If errCodeOrAppErrKeyCert = 0 Then
                Dim pCerAsString, pCertNumber, pnumcert, pCertificado As String
                Dim posicionRetenciones As Integer
                Dim posicionCfdv33 As Integer
                Dim pversionsat As Integer

                'tomar el certificado asString
                pCerAsString = FirmaSAT.Sat.GetCertAsString(mRutaCer)
                'tomar el numero de serie (certificate number)
                If pCerAsString = "" Then
                    ' GetCertAsString returns an empty string on failure, so emptiness is the only
                    ' check here. LastError carries FirmaSAT's reason.
                    _log.Write("Error al Obtener el Certificado Base 64" & FirmaSAT.General.LastError, LogMessageType.Error)
                    mDescripcionError = "Error al Obtener el Certificado Base 64" & FirmaSAT.General.LastError
                    Exit Sub
                End If
                pCertNumber = ""
                pCertNumber = FirmaSAT.Sat.GetCertNumber(mRutaCer)
                If pCertNumber = "" Then
                    mDescripcionError = "Error al Obtener el Numero de Certificado" & FirmaSAT.General.LastError
                    _log.Write(mDescripcionError, LogMessageType.Error)
                    Exit Sub
                End If
                Dim pFileLicenciaClabe As String = Application.StartupPath & "\" & "MelnoNo.lib"
                ' The serial must appear inside some decoded line of MelnoNo.lib in the startup
                ' folder. A missing file, a read error or no matching line all end here with the
                ' setup message.
                If Not BuscarCertificado(pCertNumber, pFileLicenciaClabe) Then
                    mDescripcionError = "No se tiene un archivo de configuración válido. Favor de instalar desde el setup CFDI"
                    _log.Write(mDescripcionError, LogMessageType.Error)
                    Exit Sub
                End If

                pversionsat = FirmaSAT.General.Version()
                _log.Write("Versión FirmaSat.dll: " & pversionsat.ToString(), LogMessageType.Error)

                'LINEAMIENTOS RETENCIONES
                Dim pSello As String = ""
                ' Document type is detected by plain substring search on the raw text, not by
                ' parsing. The retenciones root name wins over the cfdv33.xsd schema reference.
                ' Anything with neither marker is treated as CFDI 3.2 with lower-case attribute
                ' names.
                posicionRetenciones = InStr(Archivo_Xml, "retenciones:Retenciones")
                posicionCfdv33 = InStr(Archivo_Xml, "cfdv33.xsd")
                If posicionRetenciones > 0 Then
                    RutaArchivoXSLT = Application.StartupPath & "\XSLT\retenciones.xslt"
                    pSello = "//@Sello"
                    pCertificado = " //@Cert"
                    pnumcert = "//@NumCert"
                Else
                    If posicionCfdv33 > 0 Then
                        RutaArchivoXSLT = Application.StartupPath & "\XSLT\cadenaoriginal_3_3.xslt"
                        pSello = "//@Sello"
                        pCertificado = "//@Certificado"
                        pnumcert = "//@NoCertificado"
                    Else
                        RutaArchivoXSLT = Application.StartupPath & "\XSLT\cadenaoriginal_3_2.xslt"
                        pSello = "//@sello"
                        pCertificado = "//@certificado"
                        pnumcert = "//@noCertificado"
                    End If
                End If

                ' Trim removes whitespace ahead of an XML declaration, which LoadXml would
                ' otherwise reject.
                Dim xmlnuevo As New XmlDocument()
                xmlnuevo.LoadXml(Archivo_Xml.Trim())
                Dim Nav As XPath.XPathNavigator = xmlnuevo.CreateNavigator()
                Dim NsMng As New XmlNamespaceManager(Nav.NameTable)
                ' The XPaths used below carry no prefix, so each one selects the named attribute
                ' on elements at any depth.
                NsMng.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")

                ' Every matching attribute receives the serial, so a nested element carrying the
                ' same attribute name is overwritten too.
                For Each d As System.Xml.XPath.XPathNavigator In Nav.Select(pnumcert, NsMng)
                    d.SetValue(pCertNumber)
                Next

                ' The base64 certificate is also written before signing, so the file read by the
                ' FirmaSAT calls already carries it.
                For Each d As System.Xml.XPath.XPathNavigator In Nav.Select(pCertificado, NsMng)
                    d.SetValue(pCerAsString)
                Next
                Archivo_Xml = Nav.OuterXml

                ' Prepends the declaration only when that exact double-quoted UTF-8 text is
                ' absent. A lone vbCr separates it from the root element.
                If (InStr(Archivo_Xml, "<?xml version=""1.0"" encoding=""UTF-8""?>") = 0) Then
                    Archivo_Xml = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCr & Archivo_Xml
                End If
                ' Overwrites the input file. StreamWriter with Encoding.UTF8 writes a byte order
                ' mark first, and the reread below, with BOM detection on, returns the text
                ' without it.
                Dim ArchivoStream As New StreamWriter(RutaArchivoXML, False, Encoding.UTF8, 8192)
                ArchivoStream.WriteLine(Archivo_Xml)
                ArchivoStream.Close()
                Dim lectura As New StreamReader(RutaArchivoXML, Encoding.Default, True)
                Archivo_Xml = lectura.ReadToEnd()
                lectura.Close()

                CadenaOriginal = ""
                ' Both calls read the just-rewritten file. An empty pipe string is the failure
                ' signal checked next.
                CadenaOriginal = FirmaSAT.Sat.MakePipeStringFromXml(RutaArchivoXML)
                DigestValue = FirmaSAT.Sat.MakeDigestFromXml(RutaArchivoXML)

                If CadenaOriginal = "" Then
                    _log.Write("Error al Obtener la Cadena Original" & FirmaSAT.General.LastError, LogMessageType.Error)
                    mDescripcionError = "Error al Obtener la Cadena Original" & FirmaSAT.General.LastError
                    Exit Sub
                End If
                Dim sello As String
                ' This signature is checked for emptiness and traced, but it is not inserted into
                ' any file. The signed document itself comes from SignXml below.
                sello = FirmaSAT.Sat.MakeSignatureFromXml(RutaArchivoXML, mRutaKey, mPwdKey)
                If sello = "" Then
                    mDescripcionError = "Error al Obtener el Sello. " & FirmaSAT.General.LastError

                    _log.Write(mDescripcionError, LogMessageType.Error)

                    Exit Sub
                End If

                ' SignXml reads the rewritten input and writes the signed document to the output
                ' path. It returns 0 on success and otherwise a code for ErrorLookup.
                errCodeOrAppErrEx = FirmaSAT.Sat.SignXml(RutaArchivoXMLOut, RutaArchivoXML, mRutaKey, mPwdKey, mRutaCer)
                If errCodeOrAppErrEx <> 0 Then
                    Otrolog = Application.StartupPath & "\AlObtenerelselloconXMl.txt"
                    ' The raw numeric code is recorded in AlObtenerelselloconXMl.txt before it is
                    ' turned into text for DescripcionError.
                    Modulo.ConstruirArchivoTexto(Otrolog, errCodeOrAppErrEx, "")
                    mDescripcionError = "Error al Obtener el Sello con el XML. " & FirmaSAT.General.ErrorLookup(errCodeOrAppErrEx)

                    _log.Write(mDescripcionError, LogMessageType.Error)

                    Exit Sub
                Else
                    ' Reloads the signed output so the trace shows the final document. If that
                    ' file is absent, the text stays the pre-signature version.
                    If My.Computer.FileSystem.FileExists(RutaArchivoXMLOut) Then
                        Archivo_Xml = My.Computer.FileSystem.ReadAllText(RutaArchivoXMLOut)
                    End If

                    ' The end timestamp file is written only inside this traced block, so it is
                    ' absent when tracing is off.
                    If mGuardarlog = True Then
                        _log.Write("Cadena original: " & CadenaOriginal, LogMessageType.Error)
                        _log.Write("Sello: " & sello, LogMessageType.Error)
                        _log.Write("CerBase64: " & pCerAsString, LogMessageType.Error)
                        _log.Write("Xml antes timbre: " & Archivo_Xml, LogMessageType.Error)


                        Otrolog = Application.StartupPath & "\Log_CadenaOriginal.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, CadenaOriginal, "")
                        Otrolog = Application.StartupPath & "\Log_Sello.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, sello, "")
                        Otrolog = Application.StartupPath & "\Log_Certificado.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, pCerAsString, "")
                        Otrolog = Application.StartupPath & "\Log_XMLAntesTimbrar.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, Archivo_Xml, "")
                        Fecha = String.Format("{0:G}", Date.Now())
                        Otrolog = Application.StartupPath & "\Log_FinSellarFirmaSAT.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, Fecha, "")
                    End If

                End If
            Else
                ' Reached only when the key, password and certificate check fails. By then the
                ' input has been read but not rewritten.
                _log.Write("Verificacion de Key, Cer, Psw" & FirmaSAT.General.ErrorLookup(errCodeOrAppErrKeyCert), LogMessageType.Error)
                mDescripcionError = "Verificacion de Key, Cer, Psw" & FirmaSAT.General.ErrorLookup(errCodeOrAppErrKeyCert)
            End If
        End Sub
#End Region

#Region "Método para sellar archivo con SelloScp"
        ''' <summary>
        ''' SelloCFDI route. Checks the license first, writes only the serial into the input file,
        ''' validates key and certificate with FirmaSAT, then builds the original string through the
        ''' chosen XSLT and signs it. The seal and certificate go into a copy reloaded from disk,
        ''' which is saved to the output path. The input file ends up holding the serial but no
        ''' seal.
        ''' </summary>
        Public Sub SelloSCP()

            Dim bomEnc As Encoding
            bomEnc = Encoding.UTF8

            Dim DescargaFisica As String = Nothing
            Dim RutaArchivoXSLT As String = Nothing
            Dim RutaArchivoXML As String = ""
            Dim RutaArchivoXMLOut As String = ""
            Dim siSello, NoCertificado As String
            Dim Archivo_Xml As String = ""
            Dim Archivo_XML_Out As String = ""
            Dim SelloDigital As String = ""
            Dim otroLog2, certificadoB64 As String
            Dim SelloCFDI As New SelloCFDI.SelloCFDI
            Dim posicionRetenciones, posicionCfdv33 As Integer
            mDescripcionError = ""

            RutaArchivoXML = mRutaArchivo

            Archivo_Xml = File.ReadAllText(RutaArchivoXML)
            If mCFDSDK = True Then
                RutaArchivoXMLOut = mRutaArchivoOut
            Else
                RutaArchivoXMLOut = Path.GetDirectoryName(RutaArchivoXML) & "\" & Path.GetFileNameWithoutExtension(RutaArchivoXML) & ".xml"
            End If
            'LINEAMIENTOS RETENCIONES
            Dim pSello As String = ""
            Dim pCertificado As String
            Dim pnumcert As String
            ' Same substring-based type detection as SelloFirmaSAT. Here the chosen XSLT path is
            ' passed to ObtenerCadenaOriginal.
            posicionRetenciones = InStr(Archivo_Xml, "retenciones:Retenciones")
            posicionCfdv33 = InStr(Archivo_Xml, "cfdv33.xsd")
            If posicionRetenciones > 0 Then
                RutaArchivoXSLT = Application.StartupPath & "\XSLT\retenciones.xslt"
                pSello = "//@Sello"
                pCertificado = " //@Cert"
                pnumcert = " //@NumCert"
            Else
                If posicionCfdv33 > 0 Then
                    RutaArchivoXSLT = Application.StartupPath & "\XSLT\cadenaoriginal_3_3.xslt"
                    pSello = "//@Sello"
                    pCertificado = "//@Certificado"
                    pnumcert = "//@NoCertificado"
                Else
                    RutaArchivoXSLT = Application.StartupPath & "\XSLT\cadenaoriginal_3_2.xslt"
                    pSello = "//@sello"
                    pCertificado = "//@certificado"
                    pnumcert = "//@noCertificado"
                End If
            End If


            ' The serial is read before the license lookup. It is the only value inserted into the
            ' input file ahead of signing.
            NoCertificado = FirmaSAT.Sat.GetCertNumber(mRutaCer)
            Dim pFileLicenciaClabe As String = Application.StartupPath & "\" & "MelnoNo.lib"
            If BuscarCertificado(NoCertificado, pFileLicenciaClabe) Then

                Dim Fecha As String = String.Format("{0:G}", Date.Now())
                Dim Otrolog As String = Application.StartupPath & "\Log_inicioSellarscp.txt"
                Modulo.ConstruirArchivoTexto(Otrolog, Fecha, "")

                Dim xmlnuevo As New XmlDocument()
                xmlnuevo.LoadXml(Archivo_Xml.Trim())
                Dim Nav As XPath.XPathNavigator = xmlnuevo.CreateNavigator()
                Dim NsMng As New XmlNamespaceManager(Nav.NameTable)
                NsMng.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")

                For Each d As System.Xml.XPath.XPathNavigator In Nav.Select(pnumcert, NsMng)
                    d.SetValue(NoCertificado)
                Next

                Archivo_Xml = Nav.OuterXml

                If (InStr(Archivo_Xml, "<?xml version=""1.0"" encoding=""UTF-8""?>") = 0) Then
                    Archivo_Xml = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCr & Archivo_Xml
                End If
                ' The input file is rewritten before the key check below, so a later failure still
                ' leaves the serial written on disk.
                Dim ArchivoStream As New StreamWriter(RutaArchivoXML, False, Encoding.UTF8, 8192)
                ArchivoStream.WriteLine(Archivo_Xml)
                ArchivoStream.Close()
                Dim lectura As New StreamReader(RutaArchivoXML, Encoding.Default, True)
                Archivo_Xml = lectura.ReadToEnd()
                lectura.Close()

                Dim errorFirmaSAT As Integer = 0
                ' The key check comes after the license check and the rewrite, the reverse of
                ' SelloFirmaSAT's order.
                errorFirmaSAT = FirmaSAT.Sat.CheckKeyAndCert(mRutaKey, mPwdKey, mRutaCer)
                If errorFirmaSAT <> 0 Then
                    mDescripcionError = FirmaSAT.General.ErrorLookup(errorFirmaSAT)
                    If mGuardarlog = True Then
                        Otrolog = Application.StartupPath & "\Log_rutaXMl.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, RutaArchivoXML, "")
                        Otrolog = Application.StartupPath & "\Log_XMLAntesTimbrar.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, Archivo_Xml, "")
                        Otrolog = Application.StartupPath & "\Log_RutaCER.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mRutaCer, "")
                        Otrolog = Application.StartupPath & "\Log_RutaKey.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mRutaKey, "")
                        Otrolog = Application.StartupPath & "\Log_PassKey.txt"
                        ' The password is never traced; a fixed mask is written instead.
                        Modulo.ConstruirArchivoTexto(Otrolog, "**************", "")
                        Otrolog = Application.StartupPath & "\Log_DescripcionError.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mDescripcionError & " Al verificar el Pasword, Archivo Key y Archivo Cer", "")

                    End If
                    Exit Sub
                End If


                Dim Cadena As String = ""
                ' The original string comes from applying the XSLT to the file on disk, so it
                ' reflects the serial written above.
                Cadena = SelloCFDI.ObtenerCadenaOriginal(RutaArchivoXML, RutaArchivoXSLT)

                If Cadena = "" Then
                    mDescripcionError = "Error al Obtener la Cadena Original"
                    If mGuardarlog = True Then
                        Otrolog = Application.StartupPath & "\Log_rutaXMl.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, RutaArchivoXML, "")
                        Otrolog = Application.StartupPath & "\Log_XMLAntesTimbrar.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, Archivo_Xml, "")
                        Otrolog = Application.StartupPath & "\Log_RutaXSL.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, RutaArchivoXSLT, "")
                        Otrolog = Application.StartupPath & "\Log_CadenaOriginal.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, Cadena, "")
                        Otrolog = Application.StartupPath & "\Log_DescripcionError.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mDescripcionError, "")
                    End If
                    Exit Sub
                End If
                siSello = ""
                ' The signing routine follows only the cfdv33.xsd marker. A 3.3 document uses
                ' SellaCadena256, while 3.2 and retenciones documents without that marker use
                ' SellaCadena.
                If posicionCfdv33 > 0 Then

                    siSello = SelloCFDI.SellaCadena256(mRutaKey, mPwdKey, Cadena)

                Else

                    siSello = SelloCFDI.SellaCadena(mRutaKey, mPwdKey, Cadena)

                End If

                If siSello = "" Then
                    mDescripcionError = "Error al Obtener el Sello"
                    If mGuardarlog = True Then
                        Otrolog = Application.StartupPath & "\Log_rutaXMl.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, RutaArchivoXML, "")
                        Otrolog = Application.StartupPath & "\Log_RutaXSL.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, RutaArchivoXSLT, "")
                        Otrolog = Application.StartupPath & "\Log_CadenaOriginal.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, Cadena, "")
                        Otrolog = Application.StartupPath & "\Log_RutaKey.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mRutaKey, "")
                        Otrolog = Application.StartupPath & "\Log_PassKey.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, "******", "")
                        Otrolog = Application.StartupPath & "\Log_Sello.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, siSello, "")
                        Otrolog = Application.StartupPath & "\Log_DescripcionError.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mDescripcionError, "")
                    End If
                    Exit Sub
                End If

                'Certificado B64
                certificadoB64 = FirmaSAT.Sat.GetCertAsString(mRutaCer)

                ' An empty base64 string means the .cer could not be read. The seal computed above
                ' is then discarded.
                If certificadoB64.Length = 0 Then
                    mDescripcionError = "No se puede leer el archivo .cer '" & mRutaCer & "'"
                    If mGuardarlog = True Then
                        Otrolog = Application.StartupPath & "\Log_CertificadoB64.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, certificadoB64, "")
                        Otrolog = Application.StartupPath & "\Log_DescripcionError.txt"
                        Modulo.ConstruirArchivoTexto(Otrolog, mDescripcionError & " Al Obtener Certificado Base 64", "")
                    End If
                    Exit Sub
                End If

                Dim Doc As New XmlDocument()
                ' Reloads the rewritten input rather than reusing xmlnuevo, then fills the seal
                ' and the certificate into every matching attribute.
                Doc.Load(RutaArchivoXML)
                Dim Nav2 As XPath.XPathNavigator = Doc.CreateNavigator()
                Dim NsMng2 As New XmlNamespaceManager(Nav2.NameTable)
                NsMng2.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")

                For Each d As System.Xml.XPath.XPathNavigator In Nav2.Select(pSello, NsMng2)
                    d.SetValue(siSello)
                Next

                For Each d As System.Xml.XPath.XPathNavigator In Nav2.Select(pCertificado, NsMng2)
                    d.SetValue(certificadoB64)
                Next

                Archivo_Xml = Nav2.OuterXml

                If (InStr(Archivo_Xml, "<?xml version=""1.0"" encoding=""UTF-8""?>") = 0) Then
                    Archivo_Xml = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCr & Archivo_Xml
                End If

                'System.Xml.XmlDocument.OuterXml regresa todo el texto de comillas dobles convertidas a comilla simple.
                'Esto ocasiona que el proceso de Timbrado no se realice.
                Dim ArchivoStream2 As New StreamWriter(RutaArchivoXMLOut, False, Encoding.UTF8, 8192)
                ' Only the output path receives the sealed document. With mCFDSDK False and an
                ' input already named .xml, output and input are the same file.
                ArchivoStream2.WriteLine(Archivo_Xml)
                ArchivoStream2.Close()
                Dim lectura2 As New StreamReader(RutaArchivoXMLOut, Encoding.Default, True)
                Archivo_Xml = lectura2.ReadToEnd()
                lectura2.Close()

                If mGuardarlog = True Then

                    otroLog2 = Application.StartupPath & "\Log_CertificadoB64.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, certificadoB64, "")
                    otroLog2 = Application.StartupPath & "\Log_rutaXMl.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, RutaArchivoXML, "")
                    otroLog2 = Application.StartupPath & "\Log_XMLAntesTimbrar.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, Archivo_Xml, "")
                    otroLog2 = Application.StartupPath & "\Log_RutaXSL.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, RutaArchivoXSLT, "")
                    otroLog2 = Application.StartupPath & "\Log_CadenaOriginal.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, Cadena, "")
                    otroLog2 = Application.StartupPath & "\Log_RutaKey.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, mRutaKey, "")
                    otroLog2 = Application.StartupPath & "\Log_Sello.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, siSello, "")
                    otroLog2 = Application.StartupPath & "\Log_DescripcionError.txt"
                    Modulo.ConstruirArchivoTexto(otroLog2, mDescripcionError, "")

                End If
                ' The end timestamp is written on every run that reaches this point, regardless of
                ' mGuardarlog.
                Fecha = String.Format("{0:G}", Date.Now())
                Otrolog = Application.StartupPath & "\Log_FinSellarscp.txt"
                Modulo.ConstruirArchivoTexto(Otrolog, Fecha, "")
            Else
                ' A license failure is reported only through DescripcionError; nothing is logged
                ' here.
                mDescripcionError = "No se tiene un archivo de configuración válido. Favor de instalar desde el setup CFDI"
            End If

        End Sub

#End Region

#Region "Métodos de encriptación"
        ''' <summary>
        ''' Decodes one line character by character. Each character's substitution depends on the
        ''' whole line's length and on its own zero-based position, so the same character can decode
        ''' differently in different places. An empty line yields an empty result.
        ''' </summary>
        Private Function fnDesEncriptarCadena(ByVal pCadena As String) As String
            Dim vnCadenaEncriptada As String = String.Empty
            For vnIndice As Integer = 0 To pCadena.Length - 1
                vnCadenaEncriptada &= fnDesEncriptarCaracter(pCadena.Substring(vnIndice, 1), pCadena.Length, vnIndice)
            Next vnIndice
            Return vnCadenaEncriptada
        End Function

        ''' <summary>
        ''' The offset is the character's index in _pe minus the line length minus its position. A
        ''' positive offset is used directly. A zero or negative offset goes to the second branch,
        ''' which adds _pb.Length because VB Mod keeps the sign of the dividend. Example: index 40,
        ''' length 10, position 5 gives 25. Index 3, length 10, position 4 gives -11, which becomes
        ''' _pb.Length - 11.
        ''' </summary>
        Private Function fnDesEncriptarCaracter(ByVal pCaracter As String,
                                         ByVal pLongitud As Integer, ByVal pIndice As Integer) As String
            Dim vnCaracterEncriptado As String = pCaracter
            If _pe.IndexOf(pCaracter) <> -1 Then
                Dim vnIndiceCaracter As Integer = 0
                If _pe.IndexOf(pCaracter) - pLongitud - pIndice > 0 Then
                    vnIndiceCaracter = (_pe.IndexOf(pCaracter) - pLongitud - pIndice) Mod _pe.Length
                Else
                    vnIndiceCaracter = _pb.Length + (_pe.IndexOf(pCaracter) - pLongitud - pIndice) Mod _pe.Length
                End If
                ' The final Mod folds any result at or above _pe.Length back into range before
                ' indexing _pb.
                vnIndiceCaracter = vnIndiceCaracter Mod _pe.Length
                vnCaracterEncriptado = _pb.Substring(vnIndiceCaracter, 1)
            End If
            Return vnCaracterEncriptado
        End Function

        ''' <summary>
        ''' Returns True as soon as any decoded line contains the serial as a substring anywhere. A
        ''' missing file, an exception while reading or no matching line gives False.
        ''' </summary>
        Private Function BuscarCertificado(ByVal NoSerieCertificado As String, ByVal nombreFichero As String) As Boolean
            Dim fichero As New System.IO.FileInfo(nombreFichero)
            Dim certificado As String = ""
            Dim linea As String
            Dim cadena As String
            Dim seEncontroCertificado As Boolean = False
            Dim lector As System.IO.StreamReader

            If fichero.Exists Then
                Try
                    lector = New System.IO.StreamReader(fichero.FullName)
                    Do Until lector.EndOfStream
                        linea = lector.ReadLine()
                        cadena = fnDesEncriptarCadena(linea)
                        If InStr(cadena, NoSerieCertificado) > 0 Then
                            seEncontroCertificado = True
                            Exit Do
                        End If
                    Loop
                    certificado = lector.ReadToEnd

                Catch ex As Exception
                    Return False
                Finally
                    If lector IsNot Nothing Then
                        lector.Close()
                        lector.Dispose()
                    End If
                End Try
                Return seEncontroCertificado
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Extrae la licencia de la clabe genereada por SAT y Cliente
        ''' </summary>
        Public Function RecuperarLicencia(ByVal NoSerieCertificado As String, ByVal nombreFichero As String) As String
            ' Each decoded line is expected as serial, a bar, then a base64 license. Scanning
            ' stops at the first line lacking a bar, which is logged, or at the first line whose
            ' part before the bar contains the serial. That license is base64-decoded as UTF-8 and
            ' its NUL characters are removed.
            Dim fichero As New System.IO.FileInfo(nombreFichero)
            Dim clabe As String
            Dim cadena As String
            Dim licencia As String = ""
            Dim pos As Integer
            Dim numCert As String
            Dim lector As System.IO.StreamReader

            If fichero.Exists Then
                Try
                    lector = New System.IO.StreamReader(fichero.FullName)
                    Do Until lector.EndOfStream
                        clabe = lector.ReadLine()
                        cadena = fnDesEncriptarCadena(clabe) 'VERSION 2.0

                        ' Only the first bar splits the line, so the license part may itself
                        ' contain further bars.
                        pos = cadena.IndexOf("|")
                        If pos < 0 Then
                            _log.Write("Error: no fue posible extraer la licencia |", LogMessageType.Error)
                            Exit Do
                        End If

                        ' Matching is by containment, not equality: a serial 123 also matches a
                        ' prefix 00123.
                        numCert = cadena.Substring(0, pos)
                        'busca solo el No. Serie del Certificado
                        If InStr(numCert, NoSerieCertificado) > 0 Then
                            ' quitamos la parte del numero de certificado
                            licencia = cadena.Substring(pos + 1)
                            ' desencripta licencia
                            licencia = Encoding.UTF8.GetString(Convert.FromBase64String(licencia))
                            ' quita EOF de cadena UTF8
                            licencia = licencia.Replace(Chr(0), "")
                            Exit Do
                        End If
                    Loop
                    lector.ReadToEnd()

                    ' An empty result, whether no line matched or scanning stopped early, is only
                    ' logged. The caller receives the empty string.
                    If licencia = "" Then
                        _log.Write("Error: no fue posible localizar el certificado", LogMessageType.Error)
                    End If
                Catch ex As Exception
                    _log.Write("Error: " + ex.Message, LogMessageType.Error)
                Finally
                    If lector IsNot Nothing Then
                        lector.Close()
                        lector.Dispose()
                    End If
                End Try
            Else
                ' A missing file also returns an empty string, after logging the full path.
                _log.Write("No se encontró el archivo " + fichero.FullName, LogMessageType.Error)
            End If
            Return licencia
        End Function

#End Region

    End Class
End Namespace
