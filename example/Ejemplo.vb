' Ejemplo.exe <SelloFirmaSAT|SelloSCP|RecuperarLicencia> "<CadenaCFDI>" [NoSerie fichero]
Module Ejemplo
    ''' <summary>
    ''' Exit code 2 marks a usage error, both for too few arguments and for an unknown method.
    ''' RecuperarLicencia takes NoSerie and fichero from the third and fourth arguments and skips
    ''' DescripcionError. Both seal methods print DescripcionError.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Uso: Ejemplo.exe <SelloFirmaSAT|SelloSCP|RecuperarLicencia> ""<CadenaCFDI>"" [NoSerie fichero]")
            Return 2
        End If
        Dim sellar As New MelnoNo.XmlSellar(args(1))
        Select Case args(0)
            Case "SelloFirmaSAT" : sellar.SelloFirmaSAT()
            Case "SelloSCP" : sellar.SelloSCP()
            Case "RecuperarLicencia"
                Console.WriteLine("Licencia: " & sellar.RecuperarLicencia(args(2), args(3)))
                Return 0
            Case Else
                Console.WriteLine("Método desconocido: " & args(0))
                Return 2
        End Select
        Console.WriteLine("DescripcionError: " & sellar.DescripcionError)
        Return 0
    End Function
End Module
