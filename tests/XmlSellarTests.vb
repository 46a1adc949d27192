''' <summary>
''' Checks XmlSellar and Modulo against copies of the files in the output's data folder; xUnit
''' builds a new instance, and so a new temporary folder, for each test. Cadena gives the
''' Nombre=Valor string that points XmlSellar at the copied cfdi33.xml, prueba.cer and prueba.key
''' with a chosen key password. LogDurante returns what the log service appends to LogService.txt in
''' the program's folder while one action runs. The sealing tests expect a correct key to stop at
''' the missing license and a wrong password to stop at the key check; the rest cover license
''' recovery failures, parameter parsing, text file writing and the 3.3 cadena original XSLT.
''' </summary>
Public Class XmlSellarTests
    Private Const SinLicencia As String = "No se tiene un archivo de configuración válido. Favor de instalar desde el setup CFDI"
    ''' <summary>
    ''' The GUID in the name keeps each instance's folder apart, so tests never share or overwrite
    ''' each other's copies.
    ''' </summary>
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "XmlSellarTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(carpeta)
        ' Every file in the data folder is copied, so a test may change cfdi33.xml while the
        ' originals stay untouched.
        For Each archivo As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            File.Copy(archivo, Path.Combine(carpeta, Path.GetFileName(archivo)))
        Next
    End Sub

    Private Function Cadena(ByVal pwdKey As String) As String
        Return "RutaArchivo=" & Path.Combine(carpeta, "cfdi33.xml") & "|RutaCer=" & Path.Combine(carpeta, "prueba.cer") &
               "|RutaKey=" & Path.Combine(carpeta, "prueba.key") & "|PwdKey=" & pwdKey
    End Function

    ' What the log service appends while accion runs.
    Private Function LogDurante(ByVal accion As Action) As String
        Dim archivoLog As String = Path.Combine(Application.StartupPath, "LogService.txt")
        ' Recording the length first lets the test return only what was appended. A missing file
        ' counts as length 0.
        Dim antes As Integer = If(File.Exists(archivoLog), File.ReadAllText(archivoLog).Length, 0)
        accion()
        ' ReadAllText throws if the action leaves no log file, so callers must expect something to
        ' be logged.
        Return File.ReadAllText(archivoLog).Substring(antes)
    End Function

    <Fact>
    Public Sub SelloFirmaSAT_ConKeyCerYPasswordCorrectos_SeDetieneEnLaLicencia()
        Dim sellar As New MelnoNo.XmlSellar(Cadena("12345678a"))
        Dim inicio As String = Path.Combine(Application.StartupPath, "Log_inicioSellarFirmaSAT.txt")
        ' Deleting the start marker first means the date read afterwards must have been written
        ' during this call.
        File.Delete(inicio)
        Dim log As String = LogDurante(AddressOf sellar.SelloFirmaSAT)
        Assert.Equal(SinLicencia, sellar.DescripcionError)
        Assert.Contains(SinLicencia, log)
        Assert.True(Date.TryParse(File.ReadAllText(inicio), New Date()))
    End Sub

    <Fact>
    Public Sub SelloFirmaSAT_PasswordIncorrecto_ReportaLaVerificacion()
        Dim sellar As New MelnoNo.XmlSellar(Cadena("incorrecto"))
        sellar.SelloFirmaSAT()
        Assert.StartsWith("Verificacion de Key, Cer, Psw", sellar.DescripcionError)
        ' Requiring more than the prefix checks that the failure message carries a reason after
        ' the fixed text.
        Assert.True(sellar.DescripcionError.Length > "Verificacion de Key, Cer, Psw".Length)
    End Sub

    <Fact>
    Public Sub SelloSCP_SinLicencia_NoTocaElXml()
        Dim xml As String = Path.Combine(carpeta, "cfdi33.xml")
        Dim original As String = File.ReadAllText(xml)
        Dim sellar As New MelnoNo.XmlSellar(Cadena("12345678a"))
        sellar.SelloSCP()
        Assert.Equal(SinLicencia, sellar.DescripcionError)
        ' Equal text shows that no seal attributes were written when the license is missing.
        Assert.Equal(original, File.ReadAllText(xml))
    End Sub

    <Fact>
    Public Sub RecuperarLicencia_ArchivoInexistente_DevuelveVacioYLoRegistra()
        Dim fichero As String = Path.Combine(carpeta, "noexiste.lib")
        ' An empty parameter string is enough, since RecuperarLicencia takes the serial number and
        ' file as arguments.
        Dim sellar As New MelnoNo.XmlSellar("")
        Dim licencia As String = Nothing
        Dim log As String = LogDurante(Sub() licencia = sellar.RecuperarLicencia("30001000000300023708", fichero))
        Assert.Equal("", licencia)
        Assert.Contains("No se encontró el archivo " & fichero, log)
    End Sub

    <Fact>
    Public Sub RecuperarLicencia_LineaSinSeparador_DevuelveVacioYLoRegistra()
        Dim fichero As String = Path.Combine(carpeta, "otra.lib")
        ' Here the file exists, but its only line lacks the expected separator, so the failure
        ' comes from the extraction step and not from the missing-file path.
        File.WriteAllText(fichero, "!!!!" & Environment.NewLine)
        Dim sellar As New MelnoNo.XmlSellar("")
        Dim licencia As String = Nothing
        Dim log As String = LogDurante(Sub() licencia = sellar.RecuperarLicencia("30001000000300023708", fichero))
        Assert.Equal("", licencia)
        Assert.Contains("no fue posible extraer la licencia", log)
    End Sub

    <Fact>
    Public Sub InicializaVariables_LeeNombresSinMayusculasBooleanosListaYAusentes()
        Dim cfdsdk, modoPruebas, guardaArchivo, usarFirmaSat, guardarlog As Boolean
        Dim idSesion, accion, user, pwd, rutaCer, rutaKey, pwdKey, pwdPfx, rfc, fecha, uuid, rutaArchivo, ack, codigoError,
            descripcionError, token, cuenta, rutaArchivoOut, rutaArchivoAddenda, rutaXMLCFDI, rfcReceptor, total As String
        Dim uuidArray() As String = Nothing
        Dim tiempoEspera As Integer
        Dim modulo As New Modulo.Modulo
        ' The string mixes name cases (cfdsdk, rutacer), a lower-case "true", a comma list and a
        ' value holding "=" so that each parsing rule is exercised. RutaKey is absent and must
        ' come back empty.
        modulo.inicializaVariables("cfdsdk=True|Guardarlog=true|ModoPruebas=False|UuidArray=A1,B2,C3|rutacer=x.cer|TiempoEspera=30|Total=1=2",
                                   cfdsdk, idSesion, accion, user, pwd, rutaCer, rutaKey, pwdKey, pwdPfx, rfc, fecha, uuid, rutaArchivo,
                                   modoPruebas, ack, codigoError, descripcionError, uuidArray, token, cuenta, rutaArchivoOut, guardaArchivo,
                                   usarFirmaSat, guardarlog, rutaArchivoAddenda, rutaXMLCFDI, rfcReceptor, total, tiempoEspera)
        Assert.True(cfdsdk)
        Assert.True(guardarlog)
        Assert.False(modoPruebas)
        Assert.False(usarFirmaSat)
        Assert.Equal({"A1", "B2", "C3"}, uuidArray)
        Assert.Equal("x.cer", rutaCer)
        Assert.Equal("1=2", total)
        Assert.Equal(30, tiempoEspera)
        Assert.Equal("", rutaKey)
        Assert.Equal("", descripcionError)

        ' Reusing the same variables with an empty string checks that the booleans, the array and
        ' the integer are reset rather than kept from the previous call.
        modulo.inicializaVariables("", cfdsdk, idSesion, accion, user, pwd, rutaCer, rutaKey, pwdKey, pwdPfx, rfc, fecha, uuid, rutaArchivo,
                                   modoPruebas, ack, codigoError, descripcionError, uuidArray, token, cuenta, rutaArchivoOut, guardaArchivo,
                                   usarFirmaSat, guardarlog, rutaArchivoAddenda, rutaXMLCFDI, rfcReceptor, total, tiempoEspera)
        Assert.False(cfdsdk)
        Assert.Empty(uuidArray)
        Assert.Equal(0, tiempoEspera)
    End Sub

    <Fact>
    Public Sub ConstruirArchivoTexto_ReemplazaElTextoYReportaLaRutaQueNoPuedeEscribir()
        Dim modulo As New Modulo.Modulo
        Dim errorArchivo As String = ""
        Dim ruta As String = Path.Combine(carpeta, "texto.txt")
        modulo.ConstruirArchivoTexto(ruta, "primero largo", errorArchivo)
        ' The shorter second text must replace the first completely, not just overwrite its start.
        modulo.ConstruirArchivoTexto(ruta, "segundo", errorArchivo)
        Assert.Equal("segundo", File.ReadAllText(ruta))
        Assert.Equal("", errorArchivo)

        ' A path under a directory that does not exist makes the write fail, which must set
        ' errorArchivo.
        modulo.ConstruirArchivoTexto(Path.Combine(carpeta, "no", "existe.txt"), "texto", errorArchivo)
        Assert.NotEqual("", errorArchivo)
    End Sub

    <Fact>
    Public Sub CadenaOriginal33_OmiteSelloCertificadoSchemaLocationYVacios()
        Dim transformacion As New Xml.Xsl.XslCompiledTransform()
        transformacion.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XSLT", "cadenaoriginal_3_3.xslt"))
        Dim xml As String = Path.Combine(carpeta, "cfdi33.xml")
        ' Filling the empty Sello and Certificado attributes with S and C shows that the XSLT
        ' drops them, since neither value appears in the expected string. The leading space keeps
        ' the second Replace from matching NoCertificado.
        File.WriteAllText(xml, File.ReadAllText(xml).Replace("Sello=""""", "Sello=""S""").Replace(" Certificado=""""", " Certificado=""C"""))
        Dim salida As New StringWriter()
        transformacion.Transform(xml, Nothing, salida)
        Assert.Equal("||3.3|A|1|2026-12-15T08:00:00|01|100.00|MXN|116.00|I|PUE|06000|AAA010101AAA|PRUEBA SA DE CV|601|XAXX010101000|G03|" &
                     "01010101|1|H87|Producto|100.00|100.00|16.00|002|Tasa|0.160000|16.00||", salida.ToString())
    End Sub
End Class
