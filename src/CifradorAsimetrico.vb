Option Strict On
Option Explicit On

Imports System
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient

Imports JavaScience.PfxOpen
Imports WSESimpleTCPDLL.CertUtil

Public Class CifradorAsimetrico
       Public _PfxOpen As New JavaScience.PfxOpen

    Private Const mstrModName As String = "CifradorAsimetrico"

    ''' <summary>
    ''' Error codes are offsets from this base. Each method writes its code to plngResult before
    ''' throwing the wrapped exception. For example, a failed Cifrar leaves 100 + 4 = 104 in
    ''' plngResult.
    ''' </summary>
    Private Const glng_ERR_BASE As Long = 100
    Public Const glng_ERR_GENERANDO_LLAVE_PUBLICA As Long = glng_ERR_BASE + 1
    Public Const glng_ERR_BORRANDO_LLAVES_CONTENEDOR As Long = glng_ERR_BASE + 3
    Public Const glng_ERR_CIFRANDO As Long = glng_ERR_BASE + 4
    Public Const glng_ERR_DESCIFRANDO As Long = glng_ERR_BASE + 5
       Public Const glng_ERR_FIRMANDO As Long = glng_ERR_BASE + 14
    Public Const glng_ERR_VERIFICANDO_FIRMA As Long = glng_ERR_BASE + 15
    Public Const glng_ERR_GENERANDO_LLAVES_CONTENEDOR As Long = glng_ERR_BASE + 16
    Public Const glng_ERR_CARGANDO_LLAVE_PUBLICA_CONTENEDOR As Long = glng_ERR_BASE + 17

       ''' <summary>
       ''' Deletes the RSA key pair stored in the named CSP container. If no container has that
       ''' name, the provider constructor first creates a new key there, which is then deleted.
       ''' plngResult is 0 on success, or 103 before the wrapped exception is thrown.
       ''' </summary>
       Friend Sub BorrarContenedorLlaves(ByVal pstrContenedor As String, ByRef plngResult As Long)
           Try
               plngResult = 0

               Dim clsCSParams As New CspParameters
               clsCSParams.KeyContainerName = pstrContenedor
               Dim prov As New RSACryptoServiceProvider(clsCSParams)
               ' This must be set before Clear. Only then does releasing the provider remove the
               ' key from the container instead of leaving it stored.
               prov.PersistKeyInCsp = False
               prov.Clear()
               prov = Nothing

           Catch excep As Exception
               plngResult = glng_ERR_BORRANDO_LLAVES_CONTENEDOR

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "BorrarContenedorLlaves()", _
                               excep, glng_ERR_BORRANDO_LLAVES_CONTENEDOR, pstrContenedor))
           End Try
       End Sub

       ''' <summary>
       ''' Each Inicio event fires before the work starts. Each Fin event reports the output and a
       ''' success flag. On failure it fires with an empty string or Nothing and False, just before
       ''' the exception is rethrown, so subscribers always get a closing event except when a
       ''' handler itself throws.
       ''' </summary>
       Public Delegate Sub InicioGeneracionLlavePublicaEventHandler()
       Public Delegate Sub FinGeneracionLlavePublicaEventHandler(ByVal pstrLLavePublica As String, ByVal pblnResultado As Boolean)
       Public Delegate Sub InicioGeneracionLlavesContenedorEventHandler(ByVal pstrContenedor As String)
       Public Delegate Sub FinGeneracionLlavesContenedorEventHandler(ByVal pstrContenedor As String, ByVal pstrLlavePublica As String, ByVal pblnResultado As Boolean)

       Public Event InicioGeneracionLlavePublica As InicioGeneracionLlavePublicaEventHandler
       Public Event FinGeneracionLlavePublica As FinGeneracionLlavePublicaEventHandler
       Public Event InicioGeneracionLlavesContenedor As InicioGeneracionLlavesContenedorEventHandler
       Public Event FinGeneracionLlavesContenedor As FinGeneracionLlavesContenedorEventHandler

       ''' <summary>
       ''' Creates a new RSA key in a default provider and returns only its public half as XML. This
       ''' code neither returns nor persists the private half. plngResult is 0 on success or 101 on
       ''' failure.
       ''' </summary>
       Public Function GenerarLlavePublica(ByRef plngResult As Long) As String
           Try
               plngResult = 0

               RaiseEvent InicioGeneracionLlavePublica()

               Dim objRSACryptoServiceProvider As New RSACryptoServiceProvider()
               Dim strRSAKeyLlavePublica As String = objRSACryptoServiceProvider.ToXmlString(False)

               RaiseEvent FinGeneracionLlavePublica(strRSAKeyLlavePublica, True)

               Return strRSAKeyLlavePublica

           Catch excep As Exception
               plngResult = glng_ERR_GENERANDO_LLAVE_PUBLICA

               RaiseEvent FinGeneracionLlavePublica("", False)

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "GenerarLlavePublica()",
                               excep, glng_ERR_GENERANDO_LLAVE_PUBLICA))
           End Try
       End Function

	''' <summary>
	''' Opens the RSA key pair in the named container, creating it if absent. Returns its public key
	''' XML prefixed by a CRLF and a label. The bare public key, the container name and the
	''' connection string txtCS are also passed to CoreCifrado.CambioDestinatario, which receives
	''' plngResult by reference. Any failure sets 116.
	''' </summary>
	Public Function GenerarLlaves(ByVal pstrContenedor As String, ByRef plngResult As Long, ByVal txtCS As String) As String

		Try
			Dim strResultado As String

			RaiseEvent InicioGeneracionLlavesContenedor(pstrContenedor)
		
			'Defino parametros de CryptoservProv
			plngResult = 0

			If plngResult = 0 Then
				Dim clsCSParams As New CspParameters
                   clsCSParams.KeyContainerName = pstrContenedor
                   Dim prov As New RSACryptoServiceProvider(clsCSParams)
                   ' strResultado starts as Nothing, and VB's &= treats it as an empty string. The
                   ' result therefore begins with CRLF and then the label.
                   strResultado &= vbCrLf & "Llave Pública :   "
                   strResultado &= prov.ToXmlString(False)

                   Dim clsCoreCifrado As New CoreCifrado
                   ' The key is exported again rather than reusing strResultado, so
                   ' CambioDestinatario gets the bare XML without the label prefix.
                   clsCoreCifrado.CambioDestinatario(pstrContenedor, prov.ToXmlString(False), plngResult, txtCS)
               End If
               RaiseEvent FinGeneracionLlavesContenedor(pstrContenedor, strResultado, True)

               Return strResultado

           Catch excep As Exception
               plngResult = glng_ERR_GENERANDO_LLAVES_CONTENEDOR

               RaiseEvent FinGeneracionLlavesContenedor(pstrContenedor, "", False)

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "GenerarLlaves()",
                               excep, glng_ERR_GENERANDO_LLAVES_CONTENEDOR, pstrContenedor))
           End Try

       End Function

       Public Delegate Sub InicioCifradoEventHandler(ByVal pabEntrada() As Byte)
       Public Delegate Sub FinCifradoEventHandler(ByVal pabEntrada() As Byte, ByVal pabSalida() As Byte, ByVal pblnResultado As Boolean)

       Public Event InicioCifrado As InicioCifradoEventHandler
       Public Event FinCifrado As FinCifradoEventHandler

       ''' <summary>
       ''' Encrypts the buffer with the recipient's public key, given as RSA XML, using PKCS#1 v1.5
       ''' padding (fOAEP = False). The input is limited to the key size in bytes minus 11. A
       ''' 1024-bit key accepts at most 128 - 11 = 117 bytes, and longer buffers throw and yield
       ''' code 104. cual = 0 selects the machine key store, and the method never changes cual.
       ''' </summary>
       Public Function Cifrar(ByVal pabBuffer() As Byte, ByVal pstrXMLLlavePublicaDestinatario As String, ByRef plngResult As Long, ByRef cual As Integer) As Byte()
           Try
               plngResult = 0

               Dim prov As RSACryptoServiceProvider
               Dim clsCSParams As New CspParameters

               RaiseEvent InicioCifrado(pabBuffer)

               If cual = 0 Then
                   clsCSParams.Flags = CspProviderFlags.UseMachineKeyStore
               End If
               prov = New RSACryptoServiceProvider(clsCSParams)
               ' Importing the XML replaces the provider's generated key with the recipient's
               ' public parameters. The provider can then encrypt but not decrypt.
               prov.FromXmlString(pstrXMLLlavePublicaDestinatario)

               Dim arrCifrado As Byte()
               arrCifrado = prov.Encrypt(pabBuffer, False)

               RaiseEvent FinCifrado(pabBuffer, arrCifrado, True)

               Return arrCifrado

           Catch excep As Exception
               ' The failure and the key XML are logged before the code is set. Escribe catches
               ' its own errors, so logging cannot replace the original exception.
               Escribe("Falló! : " & excep.ToString() & "Llave a usar : " & pstrXMLLlavePublicaDestinatario)
               plngResult = glng_ERR_CIFRANDO

               RaiseEvent FinCifrado(pabBuffer, Nothing, False)

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "Cifrar()", excep,
                                            glng_ERR_CIFRANDO))
           End Try
       End Function

       ''' <summary>
       ''' Writes one trimmed message to a fixed text file and creates the folder if needed. The
       ''' StreamWriter(path) constructor overwrites the file, so only the latest message remains.
       ''' Any I/O error is caught and ignored.
       ''' </summary>
       Private Sub Escribe(ByVal Mensaje As String)
           Dim PathFile As String = "d:\imagetest\MensajeWEB.txt"
           Dim oFile As StreamWriter
           Try
               If Not Directory.Exists("d:\imagetest\") Then
                   Directory.CreateDirectory("d:\imagetest\")
               End If
               oFile = New StreamWriter(PathFile)
               oFile.WriteLine(Trim(Mensaje))
               oFile.Close()
           Catch ex As Exception
               If oFile IsNot Nothing Then oFile.Close()
           End Try

       End Sub

       Public Delegate Sub InicioDescifradoEventHandler(ByVal pabEntrada() As Byte)
       Public Delegate Sub FinDescifradoEventHandler(ByVal pabEntrada() As Byte, ByVal pabSalida() As Byte, ByVal pblnResultado As Boolean)

       Public Event InicioDescifrado As InicioDescifradoEventHandler
       Public Event FinDescifrado As FinDescifradoEventHandler


       ''' <summary>
       ''' Decrypts with a private key selected by cual, using settings under the
       ''' IDCertificateStorage registry key in HKLM. cual = 1 uses the container named by the
       ''' KeyRingSucursal value and its signature key. Any other value loads the KeyPair value's
       ''' XML into a machine-store provider. Failures yield code 105.
       ''' </summary>
       Public Function Descifrar(ByVal pabBuffer() As Byte, ByVal pstrContenedorLlaves As String, ByRef plngResult As Long, ByRef cual As Integer) As Byte()
           Dim clsCSParams As New CspParameters

           Try
               plngResult = 0

               RaiseEvent InicioDescifrado(pabBuffer)

               Dim rk As Microsoft.Win32.RegistryKey
               ' OpenSubKey returns Nothing when the key is missing. The next GetValue call then
               ' throws, and that surfaces as code 105.
               rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\IDCertificateStorage", False)

               If cual = 1 Then

                   clsCSParams.KeyContainerName = rk.GetValue("KeyRingSucursal").ToString
				' The signature key is chosen instead of the exchange key. FirmarDatos makes the
				' same choice, so decrypting and signing use one key.
				clsCSParams.KeyNumber = KeyNumber.Signature
               Else
                   clsCSParams.Flags = CspProviderFlags.UseMachineKeyStore
               End If
               Dim prov As New RSACryptoServiceProvider(clsCSParams)
               If cual = 1 Then
                   ' Exporting with True includes private parameters and throws if the container
                   ' key is not exportable.
                   prov.FromXmlString(prov.ToXmlString(True))
               Else
                   ' The stored XML must include private parameters. With only public ones,
                   ' Decrypt throws.
                   prov.FromXmlString(rk.GetValue("KeyPair").ToString)
               End If
               rk.Close()


               Dim arrDescifrado As Byte()
               ' False selects PKCS#1 v1.5 padding, matching Cifrar. Data encrypted with OAEP
               ' padding is rejected.
               arrDescifrado = prov.Decrypt(pabBuffer, False)

               RaiseEvent FinDescifrado(pabBuffer, arrDescifrado, True)

               Return arrDescifrado

           Catch excep As Exception
               Escribe("Falló! : " & excep.ToString())
               plngResult = glng_ERR_DESCIFRANDO

               RaiseEvent FinDescifrado(pabBuffer, Nothing, False)

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "Descifrar()", excep,
                   glng_ERR_DESCIFRANDO))
           End Try
       End Function

       ''' <summary>
       ''' Returns the public key XML from a certificate read from a fixed .cer file, via the
       ''' provider returned by GetCertPublicKey. The container name argument appears only in the
       ''' error details, and failures yield code 117.
       ''' </summary>
       Public Function CargarLlavePublicaContenedor(ByVal pstrContenedorLlaves As String, ByRef plngResult As Long) As String
           Try
               plngResult = 0

               Dim cert As X509Certificate
               cert = X509Certificate.CreateFromCertFile("C:\certificados\syvirix.cer")
               Dim prov As RSACryptoServiceProvider
               prov = GetCertPublicKey(cert)
			Return prov.ToXmlString(False)

		Catch excep As Exception
			plngResult = glng_ERR_CARGANDO_LLAVE_PUBLICA_CONTENEDOR

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "CargarLlavePublicaContenedor()",
                               excep, glng_ERR_CARGANDO_LLAVE_PUBLICA_CONTENEDOR, pstrContenedorLlaves))
           End Try
       End Function

       Public Delegate Sub InicioFirmadoEventHandler()
       Public Delegate Sub FinFirmadoEventHandler(ByVal pabFirmado() As Byte, ByVal pblnResultado As Boolean)

       Public Event InicioFirmado As InicioFirmadoEventHandler
       Public Event FinFirmado As FinFirmadoEventHandler

       ''' <summary>
       ''' Produces an RSA signature with SHA-1 and PKCS#1 v1.5. The private key is loaded by the
       ''' same cual rules as Descifrar. The signature is as long as the modulus, for example 128
       ''' bytes for a 1024-bit key. Failures yield code 114.
       ''' </summary>
       Public Function FirmarDatos(ByVal pabBuffer() As Byte, ByVal pstrContenedor As String, ByRef plngResult As Long, ByVal cual As Integer) As Byte()
           Try
               Dim clsCSParams As New CspParameters
               plngResult = 0

               RaiseEvent InicioFirmado()

               Dim rk As Microsoft.Win32.RegistryKey
			rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\IDCertificateStorage", False)
               If cual = 1 Then
                   clsCSParams.KeyContainerName = rk.GetValue("KeyRingSucursal").ToString
                   clsCSParams.KeyNumber = KeyNumber.Signature
               Else
                   clsCSParams.Flags = CspProviderFlags.UseMachineKeyStore
               End If

               Dim prov As New RSACryptoServiceProvider(clsCSParams)

               If cual = 1 Then
                   prov.FromXmlString(prov.ToXmlString(True))
               Else
                   prov.FromXmlString(rk.GetValue("KeyPair").ToString)

               End If
               rk.Close()

               Dim arrFirmado() As Byte
               ' SignData hashes the whole buffer itself, so callers pass the raw message rather
               ' than a digest. VerificarDatosFirmados must use SHA-1 as well.
               arrFirmado = prov.SignData(pabBuffer, New SHA1CryptoServiceProvider)

               RaiseEvent FinFirmado(arrFirmado, True)

               Return arrFirmado

           Catch excep As Exception
               plngResult = glng_ERR_FIRMANDO

               RaiseEvent FinFirmado(Nothing, False)

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "FirmarDatos()", excep,
                                           glng_ERR_FIRMANDO))
           End Try
       End Function

       Public Delegate Sub InicioVerificacionFirmaEventHandler()
       Public Delegate Sub FinVerificacionFirmaEventHandler(ByVal pblnResultado As Boolean)

       Public Event InicioVerificacionFirma As InicioVerificacionFirmaEventHandler
       Public Event FinVerificacionFirma As FinVerificacionFirmaEventHandler

       ''' <summary>
       ''' Checks an RSA SHA-1 signature against the given public key XML. Both the signed body and
       ''' the signature are read from the message. The pabFirma argument is overwritten by the
       ''' message's Firma before use, so the passed value has no effect.
       ''' </summary>
       Public Function VerificarDatosFirmados(ByVal pabBufferAVerificar As IMensajeBase,
                                           ByVal pabFirma() As Byte,
                                           ByVal pstrXMLLlavePublica As String,
                                           ByRef plngResult As Long) As Boolean
           Try
               plngResult = 0

               RaiseEvent InicioVerificacionFirma()

               Dim prov As New RSACryptoServiceProvider()
               prov.FromXmlString(pstrXMLLlavePublica)
               Dim arrBuffer() As Byte

               arrBuffer = pabBufferAVerificar.Cuerpo
               pabFirma = pabBufferAVerificar.Firma

               ' A mismatched signature returns False without an exception.
               Dim blnRet As Boolean = prov.VerifyData(arrBuffer, New SHA1CryptoServiceProvider, pabFirma)
               RaiseEvent FinVerificacionFirma(blnRet)
               Return blnRet
           Catch excep As CryptographicException
               plngResult = glng_ERR_VERIFICANDO_FIRMA

               RaiseEvent FinVerificacionFirma(False)

               Throw (Excepciones.ConstruyeExcepcion(mstrModName, "VerificarDatosFirmados()",
                               excep, glng_ERR_VERIFICANDO_FIRMA))
           End Try
       End Function
   End Class
