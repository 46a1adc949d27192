/*
 * Seals CFDI or retention XML files kept on disk. Each public method reads the XML at mRutaArchivo
 * and checks the signing certificate's number against the decoded lines of MelnoNo.lib. It then
 * writes certificate data into the document, builds the original string and signature, and leaves
 * the sealed XML at an output path. SelloFirmaSAT lets the FirmaSAT library build the chain,
 * signature and final file, while SelloSCP builds them with SelloCFDI and writes the Sello and
 * certificate attributes itself. The constructor must run first, since it fills the settings
 * through Modulo.inicializaVariables; checked failures leave a message in DescripcionError instead
 * of throwing.
 */
#pragma warning disable
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using System.Xml.XPath;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using FirmaSAT;
#pragma warning restore

namespace MelnoNo
{
    /// <summary>
    /// Holds the settings parsed from the constructor string, plus the result properties that
    /// callers read after a sealing call.
    /// </summary>
    public sealed class XmlSellar
    {
        #region "Variables"
        /// <summary>
        /// These fields, together with mFecha, mUuid, mUuidArray, mack, mCodigoError and
        /// mDescripcionError, get their values through the ref arguments of
        /// Modulo.inicializaVariables in the constructor; the sealing methods read mRutaCer,
        /// mRutaKey and mPwdKey.
        /// </summary>
        private string mUser;
        private string mpwd;
        private string mAccion;
        private string mRutaCer;
        private string mRutaKey;
        /// <summary>
        /// Password for the private key at mRutaKey; it is passed to every FirmaSAT and SelloCFDI
        /// call in this class that opens the key.
        /// </summary>
        private string mPwdKey;
        private string mPwdPfx;
        private string[] mUuidArray;
        private string mUuid;
        private string mRfc;
        private byte[] mPfx;
        private string mack;
        private string mCodigoError;
        private string mDescripcionError;
        private string mtext;
        private string mFecha;
        private byte[] mSelloCancelacion;

        private System.Threading.Thread vfhHilo;
        private bool vfbContinuidadHilo;
        private DateTime vfoFecha;
        /// <summary>
        /// Path of MelnoNo.txt in the application startup folder, set in the constructor.
        /// </summary>
        private string fic;

        /// <summary>
        /// Input XML path. Both sealing methods overwrite this file in place with the certificate
        /// number inserted before they build the seal.
        /// </summary>
        private string mRutaArchivo;
        private string mRutaArchivoAddenda;
        private bool mModoPruebas = false;
        private bool m_Success = false;
        private Modulo.Modulo Modulo = null;
        private string mToken;
        private string mCuenta;
        private bool mGuardaArchivo = false;
        private bool mUsarFirmaSat = false;
        /// <summary>
        /// When true, the sealed XML goes to mRutaArchivoOut; otherwise it goes to a .xml file with
        /// the input's name in the input's folder, so for C:\a\f.xml the output path is C:\a\f.xml
        /// again, the input itself.
        /// </summary>
        private bool mCFDSDK = false;
        /// <summary>
        /// Turns on the detailed Log_*.txt files under the startup folder; the start-time files are
        /// written whether or not this is set.
        /// </summary>
        private bool mGuardarlog = false;
        private string mRutaArchivoOut; 
        private string mLog;

        private string mIDSesion;
        private string mRutaTimbrarPruebas;
        private string mRutaTimbrarProd;
        private string mRutaCancelaPruebas;
        private string mRutaCancelaProd;
        private string mRutaRetTimbrarPruebas;
        private string mRutaRetTimbrarProd;

        /// <summary>
        /// Character tables for fnDesEncriptarCaracter: a character's position in _pe, shifted by
        /// line length and position, selects a character of _pb.
        /// </summary>
        private string _pb;
        private string _pe;

        public string Ack
        {
            get{ return mack; } 
            set{ mack = value; } 
        }

        public string CodigoError
        {
            get { return mCodigoError; } 
            set { mCodigoError = value; } 
        }

        /// <summary>
        /// Cleared at the start of SelloFirmaSAT and SelloSCP and set at the first failing step, so
        /// an empty value after a call means every checked step passed.
        /// </summary>
        public string DescripcionError
        {
            get { return mDescripcionError; } 
            set { mDescripcionError = value; } 
        }

        public string Text
        {
            get { return mtext; }
            set { mtext = value; } 
        }
        
        public string Log
        {
            get { return mLog; }
            set { mLog = value; }
        }
        #endregion
        #region "Constructor"
        /// <summary>
        /// CadenaCFDI goes unchanged to Modulo.inicializaVariables, which gets most fields by ref
        /// and can therefore set them; the decoding tables are assigned here because
        /// BuscarCertificado, reached from both sealing methods, depends on them.
        /// </summary>
        public XmlSellar(string CadenaCFDI)
        {
            Modulo = new Modulo.Modulo();
            _pb = "C~U.IHw_-ZbKxrDFJRAl9NvLV|72y4#WO^ujdnG3+&Bh=1$X%gpikasS65:Q8zTcotEe0MfmYqP";
            _pe = "+p&Q4HT~mURkXin7wqD.gBI0K_hcfW%x-Zl59=svb#VFJY^$tSodG13aL6AueCrO8jM:E|NPy2z";
            Modulo.inicializaVariables(CadenaCFDI, ref mCFDSDK, ref mIDSesion, ref mAccion,ref mUser,ref mpwd,ref mRutaCer,ref mRutaKey,ref mPwdKey, ref mPwdPfx, 
                ref mRfc, ref mFecha, ref mUuid, ref mRutaArchivo, ref mModoPruebas, ref mack, ref mCodigoError, ref mDescripcionError, ref mUuidArray, ref mToken, 
                ref mCuenta, ref mRutaArchivoOut, ref mGuardaArchivo, ref mUsarFirmaSat, ref mGuardarlog, ref mRutaArchivoAddenda);
                // Builds the path from the startup folder; the result property Log starts empty.
                fic = Application.StartupPath + "\\MelnoNo.txt";
                mLog = "";
        }
        #endregion
        #region "Sellos"
        /// <summary>
        /// Seals through FirmaSAT. After the key pair, base-64 certificate, certificate number and
        /// certificate-list checks pass, it stamps the number and certificate into the input file.
        /// It then asks FirmaSAT for the original string and signature and has SignXml write the
        /// signed document to outPath. Each check that fails sets DescripcionError and returns at
        /// once.
        /// </summary>
        public void SelloFirmaSAT()
        {
            string xPathQuery;
            string Nodo;

            int Sello;
            string tempStr;

            int Sellocfdv3;

            string NumCer;
            
            string cadenaOriginalXSLTFile;
            int CodE=0;
            mDescripcionError = "";

            // Start time in the current culture's general date/time pattern, logged to
            // Log_inicioSellarFirmaSAT.txt regardless of mGuardarlog.
            string Valor= string.Format("{0:G}", DateTime.Now);
            tempStr = Application.StartupPath + "\\Log_inicioSellarFirmaSAT.txt";
            string errorArchivo = "";
            Modulo.ConstruirArchivoTexto(tempStr, Valor,ref errorArchivo);
            // The whole file text is needed for the version marker search below.
            var xmlString = File.ReadAllText(mRutaArchivo);

            bool FIRMAWISP = mCFDSDK;
            //ruta de archivo con el cual se creara el nuevo xml
 
            string outPath;
            if (FIRMAWISP) outPath = mRutaArchivoOut;
            else outPath =  System.IO.Path.GetDirectoryName(mRutaArchivo) + "\\" + 
                 System.IO.Path.GetFileNameWithoutExtension(mRutaArchivo) + ".xml";

            string publicKey;
            string certnum;

            //validar archivos
            CodE = FirmaSAT.Sat.CheckKeyAndCert(mRutaKey, mPwdKey, mRutaCer);

            if (CodE != 0)
            {
                mDescripcionError = "Verificacion de Key, Cer, Psw" + FirmaSAT.General.ErrorLookup(CodE);
                return;
            }

            publicKey = FirmaSAT.Sat.GetCertAsString(mRutaCer);
            // Strings.Compare with false compares in binary mode and returns 0 on equality, so
            // this treats an empty certificate string as failure and appends LastError.
            if (Strings.Compare(publicKey, "",false) == 0)
            {
                mDescripcionError = "Error al Obtener el Certificado Base 64" + FirmaSAT.General.LastError();
                return;
            }

            certnum = "";
            certnum = FirmaSAT.Sat.GetCertNumber(mRutaCer);
            if (Strings.Compare(certnum, "",false) == 0)
            {
                mDescripcionError = "Error al Obtener el Numero de Certificado" + FirmaSAT.General.LastError();
                return;
            }

            // Only certificates whose number appears in a decoded line of MelnoNo.lib in the
            // startup folder may be used; a missing or unreadable list rejects every certificate.
            string file = System.Windows.Forms.Application.StartupPath + "\\MelnoNo.lib";
            bool certificadoValido = this.BuscarCertificado(certnum, file);
            if (certificadoValido)
            {
                int getVersion = FirmaSAT.General.Version();

                //investigo si es retenciones
                Sello = Strings.InStr(xmlString, @"retenciones:Retenciones", CompareMethod.Binary);
                Sellocfdv3 = Strings.InStr(xmlString, @"cfdv33.xsd", CompareMethod.Binary);
                //Si es retenciones tomo el xslt de retenciones
                if (Sello > 0)
                {
                    cadenaOriginalXSLTFile = System.Windows.Forms.Application.StartupPath + "\\XSLT\\retenciones.xslt";
                    Nodo = "//@Sello";
                    xPathQuery = " //@Cert";
                    NumCer =  "//@NumCert";
                }
                else //no es retenciones
                {
                    if (Sellocfdv3 > 0)
                    {
                        cadenaOriginalXSLTFile = System.Windows.Forms.Application.StartupPath + "\\XSLT\\cadenaoriginal_3_3.xslt";
                        Nodo = "//@Sello";
                        xPathQuery = "//@Certificado";
                        NumCer = "//@NoCertificado";
                    }
                    else 
                    {
                        cadenaOriginalXSLTFile = System.Windows.Forms.Application.StartupPath + "\\XSLT\\cadenaoriginal_3_2.xslt";
                        Nodo = "//@sello";
                        xPathQuery = "//@certificado";
                        NumCer = "//@noCertificado"; 
                    }
                }

                #region Escribir CertificadoB64
                //==>Escribir CertificadoB64
                var xmlSource = new XmlDocument();
                // Trim drops leading whitespace, which the XML parser rejects before a
                // declaration.
                xmlSource.LoadXml(xmlString.Trim());

                var xmlSourceNavigator = xmlSource.CreateNavigator();

                //Define el namespace del nodo cfdi
                XmlNamespaceManager xnm;
                xnm = new XmlNamespaceManager(xmlSourceNavigator.NameTable);
                // The queries below use no prefix, so they select attributes of that name on any
                // element.
                xnm.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3");
                
                // SetValue overwrites each matching attribute; when none exists nothing is added,
                // so the input must already carry these attributes.
                foreach (XPathNavigator nav in xmlSourceNavigator.Select(NumCer, xnm))
                    nav.SetValue(certnum);
                
                foreach (XPathNavigator nav in xmlSourceNavigator.Select(xPathQuery, xnm))
                    nav.SetValue(publicKey);

                xmlString = xmlSourceNavigator.OuterXml;
                // The exact declaration text is searched for; if it is absent, one is prepended
                // with a bare carriage return as separator.
                if (Strings.InStr(xmlString, "<?xml version=\"1.0\" encoding=\"UTF-8\"?>", CompareMethod.Binary) == 0)
                    xmlString = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r" + xmlString;

                StreamWriter streamOut;
                // Overwrites the input file because the FirmaSAT calls below read from disk, so
                // the inserted values must be saved first; Encoding.UTF8 writes a byte order mark
                // and WriteLine adds a trailing newline.
                streamOut = new System.IO.StreamWriter(mRutaArchivo, false, Encoding.UTF8, 8192);
                streamOut.WriteLine(xmlString);
                streamOut.Close();

                StreamReader readStream;
                // With byte-order-mark detection on, the UTF-8 mark written above makes the reader
                // decode UTF-8 instead of the Default fallback.
                readStream = new System.IO.StreamReader(mRutaArchivo, System.Text.Encoding.Default, true);
                xmlString = readStream.ReadToEnd();
                readStream.Close();
                #endregion
                #region Cadena original,sello y metodo de digest
                string tmpCadenaOriginal = "";

                // Both results come from the rewritten file; only the original string is checked
                // and later logged.
                tmpCadenaOriginal = FirmaSAT.Sat.MakePipeStringFromXml(mRutaArchivo);
                string message = FirmaSAT.Sat.MakeDigestFromXml(mRutaArchivo);
                if (Strings.Compare(tmpCadenaOriginal, "",false) == 0)
                {
                    mDescripcionError = "Error al Obtener la Cadena Original" + FirmaSAT.General.LastError();
                    return;
                }

                string selloSAT;
                // An empty signature stops the method before SignXml runs, so outPath is not
                // written.
                selloSAT = FirmaSAT.Sat.MakeSignatureFromXml(mRutaArchivo, mRutaKey, mPwdKey);
                if (Strings.Compare(selloSAT, "",false) == 0)
                {
                    mDescripcionError = "Al Obtener el Sello. " + FirmaSAT.General.LastError();
                    return;
                }
                #endregion
                #region Firmar_XML
                // SignXml takes the rewritten mRutaArchivo with the same key, password and
                // certificate and writes to outPath; a nonzero code is also saved to
                // AlObtenerelselloconXMl.txt before returning.
                int returnCode = FirmaSAT.Sat.SignXml(outPath, mRutaArchivo, mRutaKey, mPwdKey, mRutaCer);
                if (returnCode != 0)
                {
                    tempStr =  Application.StartupPath + "\\AlObtenerelselloconXMl.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr,Conversions.ToString(returnCode),ref errorArchivo);
                    mDescripcionError = "Al Obtener el Sello con el XML. " + FirmaSAT.General.ErrorLookup(returnCode);
                    return;
                }
                #endregion
                #region Leer XMl Generado
                //actualizar el xml con el sello
                if (MelnoNo.My.MyProject.Computer.FileSystem.FileExists(outPath))
                    xmlString = MelnoNo.My.MyProject.Computer.FileSystem.ReadAllText(outPath);
                #endregion
                #region escribir log
                // Original string, signature, certificate, XML and end time each go to their own
                // file, every call getting a fresh errorArchivo.
                if (mGuardarlog)
                {
                    tempStr = Application.StartupPath + "\\Log_CadenaOriginal.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, tmpCadenaOriginal,ref errorArchivo);
                    tempStr =  Application.StartupPath + "\\Log_Sello.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, selloSAT,ref errorArchivo);
                    tempStr =  Application.StartupPath + "\\Log_Certificado.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, publicKey,ref errorArchivo);
                    tempStr =  Application.StartupPath + "\\Log_XMLAntesTimbrar.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, xmlString,ref errorArchivo);

                    Valor = string.Format("{0:G}", DateTime.Now);
                    tempStr =  Application.StartupPath + "\\Log_FinSellarFirmaSAT.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, Valor,ref errorArchivo);
                }
                #endregion
            }
            else
            {
                //Si el certificado no se encuentra en el archivo de certificados validados... Rechazar
                mDescripcionError = "No se tiene un archivo de configuración válido. Favor de instalar desde el setup CFDI";
            }
        }
        
        /// <summary>
        /// Seals with the SelloCFDI component. The certificate-list check comes first, then the
        /// certificate number is written into the input file and the key pair is verified. Next the
        /// original string is built with the XSLT chosen for the document type and signed. Finally
        /// the Sello and certificate attributes are written into a document saved at outPath; with
        /// logging on, each failing step dumps its inputs to Log_*.txt files.
        /// </summary>
        public void SelloSCP()
        {
            string xPathQuery;
            string Nodo;
            int Sello;
            string tempStr;
            int  Sellocfdv3;
            string NumCer;
            string cadenaOriginalXSLTFile;
            string errorArchivo;

            String xmlString = null;

            SelloCFDI.SelloCFDI miSello = new SelloCFDI.SelloCFDI();
            string publicKey = "";
            mDescripcionError = "";

            string ruta1 = mRutaArchivo;
            xmlString = File.ReadAllText(ruta1);

            string outPath;
            bool FIRMAWISP = mCFDSDK;
            if (FIRMAWISP) outPath = mRutaArchivoOut;
            else outPath =  System.IO.Path.GetDirectoryName(ruta1) + "\\" + 
                System.IO.Path.GetFileNameWithoutExtension(ruta1) + ".xml";

            // Same marker detection as SelloFirmaSAT; here the choice also fixes the XSLT path and
            // the attribute that receives the seal.
            Sello = Strings.InStr(xmlString, @"retenciones:Retenciones", CompareMethod.Binary);
            Sellocfdv3 = Strings.InStr(xmlString, @"cfdv33.xsd", CompareMethod.Binary);

            //Si es retenciones tomo el xslt de retenciones
            if (Sello > 0)
            {
                cadenaOriginalXSLTFile = System.Windows.Forms.Application.StartupPath + "\\XSLT\\retenciones.xslt";
                Nodo = "//@Sello";
                xPathQuery = " //@Cert";
                NumCer =  " //@NumCert";
            }
            else //no es retenciones
            {
                if (Sellocfdv3 > 0)
                {
                    cadenaOriginalXSLTFile = System.Windows.Forms.Application.StartupPath + "\\XSLT\\cadenaoriginal_3_3.xslt";
                    Nodo = "//@Sello";
                    xPathQuery = "//@Certificado";
                    NumCer = "//@NoCertificado";
                }
                else
                {
                    cadenaOriginalXSLTFile = System.Windows.Forms.Application.StartupPath + "\\XSLT\\cadenaoriginal_3_2.xslt";
                    Nodo = "//@sello";
                    xPathQuery = "//@certificado";
                    NumCer = "//@noCertificado";
                }
            }

            // The list check runs before the key pair check, so a listed certificate whose key
            // does not match is only stopped at CheckKeyAndCert below.
            string certnum = FirmaSAT.Sat.GetCertNumber(mRutaCer);
          
            string  file = System.Windows.Forms.Application.StartupPath + "\\MelnoNo.lib";
            bool certificadoValido = this.BuscarCertificado(certnum, file);
            if (certificadoValido)
            {
            // Start time, written only after the certificate passes the list check.
            string Valor = string.Format("{0:G}", DateTime.Now);
            tempStr =  Application.StartupPath + "\\Log_inicioSellarscp.txt";
            errorArchivo = "";
            Modulo.ConstruirArchivoTexto(tempStr, Valor,ref errorArchivo);

            #region Escribo certificado
            var xmlSource = new XmlDocument();
            xmlSource.LoadXml(xmlString.Trim());

            var xmlSourceNavigator = xmlSource.CreateNavigator();

            //Define el namespace del nodo cfdi
            XmlNamespaceManager xnm;
            xnm = new XmlNamespaceManager(xmlSourceNavigator.NameTable);
            xnm.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3");
            // Only the certificate number is written at this stage; the seal and base-64
            // certificate are added after signing.
            foreach (XPathNavigator nav in xmlSourceNavigator.Select(NumCer, xnm))
                nav.SetValue(certnum);

            xmlString = xmlSourceNavigator.OuterXml;
            if (Strings.InStr(xmlString, "<?xml version=\"1.0\" encoding=\"UTF-8\"?>", CompareMethod.Binary) == 0)
                xmlString = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r" + xmlString;

            StreamWriter streamOut;
            // Saved back to the input so ObtenerCadenaOriginal, which reads from the path, sees
            // the new certificate number.
            streamOut = new System.IO.StreamWriter(ruta1, false, Encoding.UTF8, 8192);
            streamOut.WriteLine(xmlString);
            streamOut.Close();

            StreamReader readStream;
            readStream = new System.IO.StreamReader(ruta1, System.Text.Encoding.Default, true);
            xmlString = readStream.ReadToEnd();
            readStream.Close();
            #endregion

            // Runs after the input has been rewritten, so on failure the file keeps the inserted
            // number.
            int resultadoVerificacion = FirmaSAT.Sat.CheckKeyAndCert(mRutaKey, mPwdKey, mRutaCer);
            if (resultadoVerificacion != 0)
            {
                mDescripcionError = FirmaSAT.General.ErrorLookup(resultadoVerificacion);
                if (mGuardarlog)
                {
                    tempStr =  Application.StartupPath + "\\Log_rutaXMl.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, ruta1,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_XMLAntesTimbrar.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, xmlString,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_RutaCER.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mRutaCer,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_RutaKey.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mRutaKey,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_PassKey.txt";
                    errorArchivo = "";
                    // The key password is logged only as a fixed mask.
                    Modulo.ConstruirArchivoTexto(tempStr, "**************",ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_DescripcionError.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mDescripcionError + " Al verificar el Pasword, Archivo Key y Archivo Cer" ,ref errorArchivo);
                }
                return;
            }

            #region cadenaoriginal
            string tmpCad = "";
            // Transforms the rewritten input with the XSLT chosen above; an empty result is
            // treated as failure.
            tmpCad = miSello.ObtenerCadenaOriginal(mRutaArchivo, cadenaOriginalXSLTFile);
            if (Strings.Compare(tmpCad, "",false) == 0)
            {
                mDescripcionError = "Error al Obtener la Cadena Original";
                if (mGuardarlog)
                {
                    tempStr =  Application.StartupPath + "\\Log_rutaXMl.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mRutaArchivo,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_XMLAntesTimbrar.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, xmlString,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_RutaXSL.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, cadenaOriginalXSLTFile,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_CadenaOriginal.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, tmpCad,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_DescripcionError.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mDescripcionError,ref errorArchivo);
                }
                return;
            }
            #endregion

            #region SELLAR
            string tmpSello = "";
            // Only the 3.3 schema marker picks SellaCadena256; retention and 3.2 documents without
            // that marker go to SellaCadena.
            if (Sellocfdv3 > 0)
                tmpSello = miSello.SellaCadena256(mRutaKey, mPwdKey, tmpCad);
            else
                tmpSello = miSello.SellaCadena(mRutaKey, mPwdKey, tmpCad);

            if (Strings.Compare(tmpSello, "",false) == 0)
            {
                mDescripcionError = "Error al Obtener el Sello";
                if (mGuardarlog)
                {
                    tempStr =  Application.StartupPath + "\\Log_rutaXMl.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, ruta1,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_RutaXSL.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, cadenaOriginalXSLTFile,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_CadenaOriginal.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, tmpCad,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_RutaKey.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mRutaKey,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_PassKey.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, "******",ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_Sello.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, tmpSello,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_DescripcionError.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mDescripcionError,ref errorArchivo);
                }
                return;
            }
            #endregion
            #region Certificado
            // Read after signing; an empty string means the .cer file could not be read.
            publicKey = FirmaSAT.Sat.GetCertAsString(mRutaCer);
            if (publicKey.Length == 0)
            {
                mDescripcionError = "No se puede leer el archivo .cer '" + mRutaCer + "'";
                if (mGuardarlog)
                {
                    tempStr =  Application.StartupPath + "\\Log_CertificadoB64.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, publicKey,ref errorArchivo);

                    tempStr =  Application.StartupPath + "\\Log_DescripcionError.txt";
                    errorArchivo = "";
                    Modulo.ConstruirArchivoTexto(tempStr, mDescripcionError + " Al Obtener Certificado Base 64",ref errorArchivo);

                }
                return;
            }
            #endregion
            //Cargo el XML
            var xmlSource2 = new XmlDocument();
            // Reloaded from disk so the document holds the certificate number written earlier.
            xmlSource2.Load(ruta1);

            var xmlSourceNavigator2 = xmlSource2.CreateNavigator();

            //Define el namespace del nodo cfdi
            XmlNamespaceManager xnm2;
            xnm2 = new XmlNamespaceManager(xmlSourceNavigator2.NameTable);
            xnm2.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3");
            #region EscribirXML
            // Nodo and xPathQuery depend on document type, so 3.2 files get lowercase sello and
            // certificado; absent attributes are not created.
            foreach (XPathNavigator nav in xmlSourceNavigator2.Select(Nodo, xnm2))
                nav.SetValue(tmpSello);

            foreach (XPathNavigator nav in xmlSourceNavigator2.Select(xPathQuery, xnm2))
                nav.SetValue(publicKey);

            xmlString = xmlSourceNavigator2.OuterXml;
            if (Strings.InStr(xmlString, "<?xml version=\"1.0\" encoding=\"UTF-8\"?>", CompareMethod.Binary) == 0)
                xmlString = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r" + xmlString;

            StreamWriter streamOut2;
            // Written to outPath, not the input; when mCFDSDK is false and the input ends in .xml
            // the two are the same file.
            streamOut2 = new System.IO.StreamWriter(outPath, false, Encoding.UTF8, 8192);
            streamOut2.WriteLine(xmlString);
            streamOut2.Close();

            StreamReader readStream2;
            // Reread with byte-order-mark detection so the UTF-8 text is decoded for the log
            // below.
            readStream2 = new System.IO.StreamReader(outPath, System.Text.Encoding.Default, true);
            xmlString = readStream2.ReadToEnd();
            readStream2.Close();
            #endregion
            #region escribirLog
            // Written only after every step succeeded, so the DescripcionError log here receives
            // the empty message.
            if (mGuardarlog)
            {
                tempStr =  Application.StartupPath + "\\Log_CertificadoB64.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr, publicKey,ref errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_rutaXMl.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr, ruta1,ref errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_XMLAntesTimbrar.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr, xmlString,ref errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_RutaXSL.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr, cadenaOriginalXSLTFile,ref errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_CadenaOriginal.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr,tmpCad,ref  errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_RutaKey.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr, mRutaKey,ref  errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_Sello.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr,tmpSello,ref  errorArchivo);

                tempStr =  Application.StartupPath + "\\Log_DescripcionError.txt";
                errorArchivo = "";
                Modulo.ConstruirArchivoTexto(tempStr, mDescripcionError,ref  errorArchivo);

            }
            #endregion

            // End time is written whenever sealing completes, independent of mGuardarlog.
            Valor = string.Format("{0:G}", DateTime.Now);
            tempStr =  Application.StartupPath + "\\Log_FinSellarscp.txt";
            errorArchivo = "";
            Modulo.ConstruirArchivoTexto(tempStr, Valor,ref  errorArchivo);
    }
            else
            {
                //Si el certificado no se encuentra en el archivo de certificados validados... Rechazar
                mDescripcionError = "No se tiene un archivo de configuración válido. Favor de instalar desde el setup CFDI";
            }
        }
        #endregion

        /// <summary>
        /// Decodes a line one character at a time; each mapping depends on the line's total length
        /// and the zero-based position, so one character can decode differently in different
        /// places. An empty line returns empty, since the loop bound is then -1.
        /// </summary>
        private string fnDesEncriptarCadena(string pCadena)
        {
            string strDesEncriptarCadena = string.Empty;
            for (int Lsw_Paso = 0, loopTo = checked(pCadena.Length - 1); Lsw_Paso <= loopTo; Lsw_Paso++)
                strDesEncriptarCadena += fnDesEncriptarCaracter(pCadena.Substring(Lsw_Paso, 1), pCadena.Length, Lsw_Paso);

            return strDesEncriptarCadena;
        }

        /// <summary>
        /// Characters absent from _pe come back unchanged. Otherwise the index k in _pe is shifted
        /// back by the line length and position: for k = 10, length 4, index 2, the difference 10 -
        /// 4 - 2 = 4 is positive and selects _pb[4].
        /// </summary>
        private string fnDesEncriptarCaracter(string pCaracter, int pLongitud, int pIndice)
        {
            string tmpCharVal;
            int Lw_Resto;

            tmpCharVal = pCaracter;
            if (_pe.IndexOf(pCaracter) != -1)
            {
                Lw_Resto = 0;
                // A difference of zero or less takes the other branch. C# % keeps the sign, so for
                // k = 3, length 5, index 1 the difference -3 gives _pb.Length - 3, and the final %
                // _pe.Length brings the index below _pe.Length before it indexes _pb.
                if (checked(_pe.IndexOf(pCaracter) - pLongitud - pIndice) > 0)
                    Lw_Resto = checked(_pe.IndexOf(pCaracter) - pLongitud - pIndice) % _pe.Length;
                else
                    Lw_Resto = checked(_pb.Length + (_pe.IndexOf(pCaracter) - pLongitud - pIndice) % _pe.Length);

                Lw_Resto %= _pe.Length;
                tmpCharVal = _pb.Substring(Lw_Resto, 1); 
            }
            return tmpCharVal;
        }

        /// <summary>
        /// Returns true when any decoded line of the file contains NoSerieCertificado as a
        /// case-sensitive substring; a missing file, or any exception while reading or decoding,
        /// yields false. Every line is read even after a match.
        /// </summary>
        private bool BuscarCertificado(string NoSerieCertificado, string nombreFichero)
        {
            StreamReader streamReader = null;
            bool resultado = false;
            FileInfo fileInfo = new FileInfo(nombreFichero);
            string lineaDesencriptada;
            bool encontrado = false;

            if (fileInfo.Exists)
            {
                try
                {
                    streamReader = new StreamReader(fileInfo.FullName);
                    while (!streamReader.EndOfStream)
                    {
                        string linea = streamReader.ReadLine();
                        lineaDesencriptada = fnDesEncriptarCadena(linea);
                        if (Strings.InStr(lineaDesencriptada, NoSerieCertificado, CompareMethod.Binary) > 0)
                            encontrado = true;
                    }

                    resultado = encontrado;
                }
                catch (Exception)
                {
                    resultado = false;
                }
                finally
                {
                    // The reader is closed in finally, so the list file is released on both normal
                    // exit and exception.
                    if (streamReader != null)
                    {
                        streamReader.Close();
                        streamReader.Dispose();
                    }
                }
            }

            return resultado;
        }
    }
}
