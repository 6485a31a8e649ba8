' Builds encrypted and signed messages on top of CoreCifrado, working on message objects, on files
' or on byte arrays. Encryption is hybrid: CifradorSimetrico generates a fresh key and IV and
' encrypts the body, then CifradorAsimetrico encrypts that key and IV with the recipient's RSA
' public key, which is either passed in or read from the machine's key store. Signing hands the
' message's full buffer and sender to CifradorAsimetrico.FirmarDatos and stores the output in
' Firma. The file and byte-array methods load a PMensajeBase, delegate to the message-level Cifrar
' or Firmar, then save or return the result. Each step threads a Long result code, where 0 means
' success and any other value makes the remaining steps skip; failures throw an exception built by
' ConstruyeExcepcion with one of the 30x codes, and a Fin event with a False flag is raised from
' the Catch block before rethrowing.
Option Strict Off
Option Explicit On

Imports System.IO


Public Class CifradorMensaje
    Inherits CoreCifrado
    Public _PfxOpen As New JavaScience.PfxOpen()
    Private Const mstrModName As String = "CifradorMensaje"
    ''' <summary>
    ''' Each public code below equals this base plus an offset from 1 to 5; on failure the matching
    ''' code is written to the result argument and also handed to ConstruyeExcepcion.
    ''' </summary>
    Private Const glng_ERR_BASE As Long = 300
    Public Const glng_ERR_CIFRANDO_MENSAJE As Long = 301
    Public Const glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS As Long = 302
    Public Const glng_ERR_OBTENIENDO_LLAVE_PUBLICA As Long = 303
    Public Const glng_ERR_FIRMANDO_MENSAJE As Long = 304
    Public Const glng_ERR_FIRMANDO_MENSAJE_ARCHIVOS As Long = 305


    ''' <summary>
    ''' Set to a new DescifradorMensaje by each CifrarByteArrayTest call, which uses it to decrypt
    ''' what it has just encrypted.
    ''' </summary>
    Public mobjDescifradorMensaje As DescifradorMensaje
    ''' <summary>
    ''' Receives the result code of the decryption in CifrarByteArrayTest; it lives on the instance
    ''' and is overwritten by each call.
    ''' </summary>
    Public lngRes As Long

    ''' <summary>
    ''' FinFirmado and FinCifrado pass the result message ByRef, so a handler that assigns a
    ''' different object changes what the raising method returns afterwards.
    ''' </summary>
    Public Event FinFirmado(ByVal pMensaje As IMensajeBase, ByRef pMensajeFirmado As IMensajeBase, ByVal pblnResultado As Boolean)
    Public Event InicioFirmado(ByVal pMensaje As IMensajeBase)
    Public Event FinFirmadoArchivo(ByVal pstrArchivoOrigen As String, ByVal pstrArchivoDestino As String, ByVal pblnResultado As Boolean)
    Public Event InicioFirmadoArchivo(ByVal pstrArchivoOrigen As String, ByVal pstrArchivoDestino As String)
    ''' <summary>
    ''' The file-level methods return 0 whenever no exception occurs, so this flag is where their
    ''' actual success is reported.
    ''' </summary>
    Public Event FinCifradoArchivo(ByVal pstrArchivoDestino As String, ByVal pblnResultado As Boolean)
    Public Event InicioCifradoArchivo(ByVal pstrArchivoOrigen As String, ByVal pstrArchivoDestino As String)

    Public Event FinCifrado(ByVal pMensaje As IMensajeBase, ByRef pMensajeCifrado As IMensajeBase, ByVal pblnResultado As Boolean)
    Public Event InicioCifrado(ByVal pMensaje As IMensajeBase)
    ''' <summary>
    ''' Looks up the public key stored for the message's Usuario through ObjPersistencia, passing
    ''' lsCS through unchanged. The code is reset to 0 first so the lookup's own code is what the
    ''' caller sees; on any exception it becomes 303 and a wrapped exception is thrown.
    ''' </summary>
    Public Function ObtenerLlavePublicaDestinatario(ByVal pobjMensajeBase As IMensajeBase, ByRef plngResult As Long, ByVal lsCS As String) As String
        Try
            plngResult = 0
            Return ObjPersistencia.ObtenerLlavePublica(pobjMensajeBase.Usuario, plngResult, lsCS)
        Catch ex As Exception
            plngResult = glng_ERR_OBTENIENDO_LLAVE_PUBLICA
            Throw ConstruyeExcepcion(mstrModName, "ObtenerLlavePublicaDestinatario()", ex, glng_ERR_OBTENIENDO_LLAVE_PUBLICA)
        End Try
    End Function

    Public Function Cifrar(ByVal pMensaje As IMensajeBase, ByRef plngResult As Long, ByVal lsCS As String) As Byte()
        ' Clon may set plngResult before the Try; a non-zero code from it skips every encryption
        ' stage below, while the Inicio and Fin events still fire. Usuario on the clone is then
        ' overwritten with the sender.
        Dim lobjMensajeCifrado As IMensajeBase = pMensaje.Clon(plngResult)
        lobjMensajeCifrado.Usuario = pMensaje.Remitente

        Try
            RaiseEvent InicioCifrado(pMensaje)
            Dim oCifradorSimetrico As CifradorSimetrico = New CifradorSimetrico
            Dim oCifradorAsimetrico As CifradorAsimetrico = New CifradorAsimetrico
            Dim cspParams As New System.Security.Cryptography.CspParameters()
            ' The key is opened read-only under HKEY_LOCAL_MACHINE and holds where the recipient
            ' key lives; if it is absent, OpenSubKey returns Nothing and the next access throws
            ' into the Catch.
            Dim myKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\IDCertificateStorage", False)
            Dim KeyTarget As String
            Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider


            ' When lsCS is "1" the key comes from a CryptoAPI key container named by the
            ' KeyRingSucursal value; any other value, empty included, loads a certificate file
            ' whose path is in KeyRingCentral and takes its public key.
            If lsCS = "1" Then
                KeyTarget = "KeyRingSucursal"
                cspParams.KeyContainerName = myKey.GetValue(KeyTarget).ToString
                ' This selects the container's signature key pair, not its exchange pair.
                cspParams.KeyNumber = System.Security.Cryptography.KeyNumber.Signature

                rsa = New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)
                ' ToXmlString(False) exports only the public modulus and exponent, which is all
                ' the asymmetric stage needs.
                lobjMensajeCifrado.LlavePublicaDestinatario = rsa.ToXmlString(False)
            Else


                KeyTarget = "KeyRingCentral"
                Dim objCertificado As System.Security.Cryptography.X509Certificates.X509Certificate = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromCertFile(myKey.GetValue(KeyTarget).ToString)
                rsa = WSESimpleTCPDLL.CertUtil.GetCertPublicKey(objCertificado)
                lobjMensajeCifrado.LlavePublicaDestinatario = rsa.ToXmlString(False)
            End If
            myKey.Close()

            ' Each stage runs only if the previous one left the code at 0. The key and IV are
            ' generated into the clone, the body is encrypted with them, and only then are the key
            ' and IV replaced by their RSA-encrypted forms; in the reverse order the body would be
            ' encrypted with already-wrapped material.
            If plngResult = 0 Then
                oCifradorSimetrico.GenerarLlave(lobjMensajeCifrado.LlaveSimetrica, lobjMensajeCifrado.IV, plngResult)
                If plngResult = 0 Then
                    lobjMensajeCifrado.Cuerpo = oCifradorSimetrico.Cifrar(lobjMensajeCifrado.Cuerpo, lobjMensajeCifrado.LlaveSimetrica, lobjMensajeCifrado.IV, plngResult)
                    If plngResult = 0 Then
                        lobjMensajeCifrado.LlaveSimetrica = oCifradorAsimetrico.Cifrar(lobjMensajeCifrado.LlaveSimetrica, lobjMensajeCifrado.LlavePublicaDestinatario, plngResult, lsCS)
                        If plngResult = 0 Then
                            lobjMensajeCifrado.IV = oCifradorAsimetrico.Cifrar(lobjMensajeCifrado.IV, lobjMensajeCifrado.LlavePublicaDestinatario, plngResult, lsCS)
                            If plngResult = 0 Then
                                lobjMensajeCifrado.Cifrado = True
                            End If
                        End If
                    End If
                End If
            End If
            ' Success is reported as plngResult = 0; the buffer is returned even when a stage
            ' failed, so callers must check plngResult rather than the bytes.
            RaiseEvent FinCifrado(pMensaje, lobjMensajeCifrado, plngResult = 0)
            Return lobjMensajeCifrado.BufferCompletoMensaje
        Catch ex As Exception
            ' The code is forced to 301 and FinCifrado raised with False before the wrapped
            ' exception leaves, so a listener that saw InicioCifrado still gets a Fin.
            plngResult = glng_ERR_CIFRANDO_MENSAJE
            RaiseEvent FinCifrado(pMensaje, lobjMensajeCifrado, False)
            Throw ConstruyeExcepcion(mstrModName, "Cifrar()", ex, glng_ERR_CIFRANDO_MENSAJE)
        End Try
    End Function

    ''' <summary>
    ''' Same pipeline as the overload above, except the recipient key arrives as
    ''' pstrLlavePublicaDestinatario, Usuario is left as cloned, and cual goes to CifradorAsimetrico
    ''' where the other overload passes lsCS. It returns the message object so callers can test
    ''' Cifrado.
    ''' </summary>
    Public Function Cifrar(ByVal pMensaje As IMensajeBase, ByVal pstrLlavePublicaDestinatario As String, ByRef plngResult As Long, ByRef cual As Integer) As IMensajeBase
        Dim lobjMensajeCifrado As IMensajeBase = pMensaje.Clon(plngResult)

        Try
            RaiseEvent InicioCifrado(pMensaje)
            Dim oCifradorSimetrico As CifradorSimetrico = New CifradorSimetrico
            Dim oCifradorAsimetrico As CifradorAsimetrico = New CifradorAsimetrico

            lobjMensajeCifrado.LlavePublicaDestinatario = pstrLlavePublicaDestinatario

            If plngResult = 0 Then
                oCifradorSimetrico.GenerarLlave(lobjMensajeCifrado.LlaveSimetrica, lobjMensajeCifrado.IV, plngResult)
                If plngResult = 0 Then
                    lobjMensajeCifrado.Cuerpo = oCifradorSimetrico.Cifrar(lobjMensajeCifrado.Cuerpo, lobjMensajeCifrado.LlaveSimetrica, lobjMensajeCifrado.IV, plngResult)
                    If plngResult = 0 Then
                        lobjMensajeCifrado.LlaveSimetrica = oCifradorAsimetrico.Cifrar(lobjMensajeCifrado.LlaveSimetrica, lobjMensajeCifrado.LlavePublicaDestinatario, plngResult, cual)
                        If plngResult = 0 Then
                            lobjMensajeCifrado.IV = oCifradorAsimetrico.Cifrar(lobjMensajeCifrado.IV, lobjMensajeCifrado.LlavePublicaDestinatario, plngResult, cual)
                            If plngResult = 0 Then
                                ' The file overload that takes a key saves only when this flag is
                                ' True.
                                lobjMensajeCifrado.Cifrado = True
                            End If
                        End If
                    End If
                End If
            End If
            RaiseEvent FinCifrado(pMensaje, lobjMensajeCifrado, plngResult = 0)
            Return lobjMensajeCifrado
        Catch ex As Exception
            plngResult = glng_ERR_CIFRANDO_MENSAJE
            RaiseEvent FinCifrado(pMensaje, lobjMensajeCifrado, False)
            Throw ConstruyeExcepcion(mstrModName, "Cifrar()", ex, glng_ERR_CIFRANDO_MENSAJE)
        End Try
    End Function

    ''' <summary>
    ''' plngResult is ByVal here, so the codes set inside stay local; the method returns 0 whenever
    ''' no exception occurs and reports success only through the FinCifradoArchivo flag.
    ''' </summary>
    Public Function Cifrar(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByVal pstrDestinatario As String, ByVal plngResult As Long, ByVal lsCS As String, Optional ByVal pstrRemitente As String = "", Optional ByVal pblnBorraOrigen As Boolean = False) As Long
        Try
            ' An empty sender defaults to the recipient: destinatario "ABC" with no remitente
            ' gives Remitente and Usuario both equal to "ABC".
            If pstrRemitente = "" Then pstrRemitente = pstrDestinatario
            plngResult = 0
            RaiseEvent InicioCifradoArchivo(pstrRutaOrigen, pstrRutaDestino)
            Dim lobjMensajeBase As PMensajeBase = New PMensajeBase(pstrRutaOrigen)
            Dim lblnResultado As Boolean = False

            ' CargaArchivo reads pstrRutaOrigen; if it returns False nothing is encrypted or saved
            ' and the Fin event reports False.
            If lobjMensajeBase.CargaArchivo(plngResult) Then
                lobjMensajeBase.MensajeBase.Destinatario = pstrDestinatario
                lobjMensajeBase.MensajeBase.Remitente = pstrRemitente
                lobjMensajeBase.MensajeBase.Usuario = pstrRemitente

                Dim bytesMensajeCifrado As Byte() = Cifrar(lobjMensajeBase.MensajeBase, plngResult, lsCS)
                ' The encrypted bytes replace the loaded message's buffer and the path switches to
                ' the destination, so GuardaArchivo writes there instead of over the source.
                lobjMensajeBase.MensajeBase.BufferCompletoMensaje = bytesMensajeCifrado
                lobjMensajeBase.RutaArchivo = pstrRutaDestino
                ' Saved only when every encryption step left the code at 0.
                If plngResult = 0 Then lblnResultado = lobjMensajeBase.GuardaArchivo(plngResult)
                ' The source is deleted only after a successful save and only when the caller
                ' asked for it.
                If lblnResultado And pblnBorraOrigen Then
                    System.IO.File.Delete(pstrRutaOrigen)
                End If
            End If

            RaiseEvent FinCifradoArchivo(pstrRutaDestino, lblnResultado)
            Return 0
        Catch ex As Exception
            plngResult = glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinCifradoArchivo(pstrRutaDestino, False)
            Throw ConstruyeExcepcion(mstrModName, "Cifrar()", ex, glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS, pstrRutaOrigen, pstrRutaDestino)
        End Try
    End Function

    ''' <summary>
    ''' Byte-array form of the lsCS file overload: CargaArchivoBinary parses the input bytes instead
    ''' of reading a file, Usuario is left to Cifrar, which sets it from Remitente, and the
    ''' encrypted buffer is returned instead of saved. No Inicio event is raised, and if loading
    ''' fails the returned array stays Nothing.
    ''' </summary>
    Public Function CifrarByteArray(ByVal ArchivoOrigen() As Byte, ByVal pstrRemitente As String, ByVal pstrDestinatario As String, ByRef plngResult As Long, ByVal lsCS As String) As Byte()
        Try
            Dim lobjMensajeBase As PMensajeBase = New PMensajeBase("")
            Dim lblnResultado As Boolean = False
            plngResult = 0
            Dim lobjMensajeCifrado() As Byte

            If lobjMensajeBase.CargaArchivoBinary(ArchivoOrigen, plngResult) Then
                lobjMensajeBase.MensajeBase.Destinatario = pstrDestinatario
                lobjMensajeBase.MensajeBase.Remitente = pstrRemitente

                lobjMensajeCifrado = Cifrar(lobjMensajeBase.MensajeBase, plngResult, lsCS)
                lblnResultado = (plngResult = 0)
            End If

            RaiseEvent FinCifradoArchivo("pstrRutaDestino", lblnResultado)
            Return lobjMensajeCifrado
        Catch ex As Exception
            plngResult = glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinCifradoArchivo("pstrRutaDestino", False)
            Throw ConstruyeExcepcion(mstrModName, "CifrarByteArray()", ex, glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS, "pstrRutaOrigen", "pstrRutaDestino")
        End Try
    End Function

    ''' <summary>
    ''' Encrypts with CifrarByteArray, decrypts the output again with a fresh DescifradorMensaje,
    ''' and when escribeDestino is 1 writes the decrypted bytes, not the ciphertext, to
    ''' pstrRutaDestino. It returns 0 whenever no exception occurs; the Fin flag is True only if
    ''' that write took place and succeeded, and the decryption code lands in lngRes.
    ''' </summary>
    Public Function CifrarByteArrayTest(ByVal ArchivoOrigen() As Byte, ByVal pstrRemitente As String, ByVal pstrDestinatario As String, ByVal plngResult As Long,
                                        ByVal Firma As Integer, ByVal lsCS As String, ByVal pstrRutaDestino As String, ByVal escribeDestino As Integer) As Long

        Dim bytesInputDescif As Byte()


        Try
            Dim lobjMensajeBase As PMensajeBase = New PMensajeBase("")
            Dim lblnResultado As Boolean = False
            plngResult = 0
            Dim lobjMensajeCifrado() As Byte
            lobjMensajeCifrado = CifrarByteArray(ArchivoOrigen, pstrRemitente, pstrDestinatario, plngResult, lsCS)

            If lobjMensajeCifrado.Length > 0 Then
                ' RutaArchivo is set only so the write below knows its target.
                lobjMensajeBase.RutaArchivo = pstrRutaDestino
                mobjDescifradorMensaje = New DescifradorMensaje
                'Descifra el mensaje cifrado
                bytesInputDescif = mobjDescifradorMensaje.DescifrarByteArray(lobjMensajeCifrado, lngRes, "SymeVex", 1)
                If escribeDestino = 1 Then
                    lblnResultado = lobjMensajeBase.GuardaArchivoByteArray(bytesInputDescif)
                End If

            End If

            RaiseEvent FinCifradoArchivo(pstrRutaDestino, lblnResultado)
            Return 0
        Catch ex As Exception
            plngResult = glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinCifradoArchivo(pstrRutaDestino, False)
            Throw ConstruyeExcepcion(mstrModName, "CifrarByteArrayTest()", ex, glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS, "pstrRutaOrigen", "pstrRutaDestino")
        End Try
    End Function




    ''' <summary>
    ''' Encrypts a file for an explicitly given recipient key by calling the object-level Cifrar
    ''' with that key and cual. Unlike the lsCS file overload, it decides whether to save by the
    ''' Cifrado flag of the returned clone and stores that clone in PMensajeBase so GuardaArchivo
    ''' serialises it; plngResult is ByRef here, so the caller sees the codes.
    ''' </summary>
    Public Function Cifrar(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByVal pstrDestinatario As String, ByVal pstrRemitente As String, ByVal pstrLlavePublicaDestinatario As String, ByRef plngResult As Long, ByRef cual As Integer, Optional ByVal pblnBorraOrigen As Boolean = False) As Long
        Try
            plngResult = 0
            RaiseEvent InicioCifradoArchivo(pstrRutaOrigen, pstrRutaDestino)
            Dim lobjMensajeBase As PMensajeBase = New PMensajeBase(pstrRutaOrigen)
            Dim lblnResultado As Boolean = False
            If lobjMensajeBase.CargaArchivo(plngResult) Then
                lobjMensajeBase.MensajeBase.Destinatario = pstrDestinatario
                lobjMensajeBase.MensajeBase.Remitente = pstrRemitente
                Dim lobjMensajeCifrado As IMensajeBase = Cifrar(lobjMensajeBase.MensajeBase, pstrLlavePublicaDestinatario, plngResult, cual)
                If lobjMensajeCifrado.Cifrado Then
                    lobjMensajeBase.MensajeBase = lobjMensajeCifrado
                    lobjMensajeBase.RutaArchivo = pstrRutaDestino
                    lblnResultado = lobjMensajeBase.GuardaArchivo(plngResult)
                    If lblnResultado And pblnBorraOrigen Then
                        System.IO.File.Delete(pstrRutaOrigen)
                    End If
                End If
            End If
            RaiseEvent FinCifradoArchivo(pstrRutaDestino, lblnResultado)
            Return 0
        Catch ex As Exception
            plngResult = glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinCifradoArchivo(pstrRutaDestino, False)
            Throw ConstruyeExcepcion(mstrModName, "Cifrar()", ex, glng_ERR_CIFRANDO_MENSAJE_ARCHIVOS, pstrRutaOrigen, pstrRutaDestino)
        End Try
    End Function

    ''' <summary>
    ''' Signs a clone: FirmarDatos receives the clone's full buffer, its Remitente and cual, and its
    ''' output goes into Firma. The buffer is read before Firma is assigned. Firmado becomes True
    ''' only when the code is 0, and the file overloads save only in that case.
    ''' </summary>
    Public Function Firmar(ByVal pMensaje As IMensajeBase, ByRef plngResult As Long, ByVal cual As Integer) As IMensajeBase
        Dim lobjMensajeFirmado As IMensajeBase = pMensaje.Clon(plngResult)

        Try
            RaiseEvent InicioFirmado(pMensaje)
            Dim oCifradorAsimetrico As CifradorAsimetrico = New CifradorAsimetrico
            lobjMensajeFirmado.Firma = oCifradorAsimetrico.FirmarDatos(lobjMensajeFirmado.BufferCompletoMensaje, lobjMensajeFirmado.Remitente, plngResult, cual)
            If plngResult = 0 Then
                lobjMensajeFirmado.Firmado = True
            End If
            RaiseEvent FinFirmado(pMensaje, lobjMensajeFirmado, plngResult = 0)
            Return lobjMensajeFirmado
        Catch ex As Exception
            plngResult = glng_ERR_FIRMANDO_MENSAJE
            RaiseEvent FinFirmado(pMensaje, lobjMensajeFirmado, False)
            Throw ConstruyeExcepcion(mstrModName, "Firmar()", ex, glng_ERR_FIRMANDO_MENSAJE)
        End Try

    End Function

    ''' <summary>
    ''' Signs a file without setting Destinatario or Remitente first, so FirmarDatos works with
    ''' whatever Remitente CargaArchivo produced. The signed clone replaces the loaded message and
    ''' is written to pstrRutaDestino only when Firmado is True; success travels in the
    ''' FinFirmadoArchivo flag.
    ''' </summary>
    Public Function Firmar(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByRef plngResult As Long, ByVal lsRemitente As String, ByVal cual As Integer) As Long
        Dim lobjMensajeBase As PMensajeBase = New PMensajeBase(pstrRutaOrigen)
        Dim lblnResultado As Boolean = False

        Try
            plngResult = 0
            RaiseEvent InicioFirmadoArchivo(pstrRutaOrigen, pstrRutaDestino)
            If lobjMensajeBase.CargaArchivo(plngResult) Then
                Dim lobjMensajeFirmado As IMensajeBase = Firmar(lobjMensajeBase.MensajeBase, plngResult, cual)
                If lobjMensajeFirmado.Firmado Then
                    lobjMensajeBase.MensajeBase = lobjMensajeFirmado
                    lobjMensajeBase.RutaArchivo = pstrRutaDestino
                    lblnResultado = lobjMensajeBase.GuardaArchivo(plngResult)
                End If
            End If
            RaiseEvent FinFirmadoArchivo(pstrRutaOrigen, pstrRutaDestino, lblnResultado)
            Return 0
        Catch ex As Exception
            plngResult = glng_ERR_FIRMANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinFirmadoArchivo(pstrRutaOrigen, pstrRutaDestino, False)
            Throw ConstruyeExcepcion(mstrModName, "Firmar()", ex, glng_ERR_FIRMANDO_MENSAJE_ARCHIVOS, pstrRutaOrigen, pstrRutaDestino)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but Destinatario is set from pstrDestinatario and Remitente from
    ''' lsRemitente first, so lsRemitente is the identity FirmarDatos signs with.
    ''' </summary>
    Public Function Firmar(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByVal pstrDestinatario As String, ByVal pstrRemitente As String, ByRef plngResult As Long, ByVal lsRemitente As String, ByVal cual As Integer) As Long
        Try
            plngResult = 0
            RaiseEvent InicioFirmadoArchivo(pstrRutaOrigen, pstrRutaDestino)
            Dim lobjMensajeBase As PMensajeBase = New PMensajeBase(pstrRutaOrigen)
            Dim lblnResultado As Boolean = False
            If lobjMensajeBase.CargaArchivo(plngResult) Then
                lobjMensajeBase.MensajeBase.Destinatario = pstrDestinatario
                lobjMensajeBase.MensajeBase.Remitente = lsRemitente
                Dim lobjMensajeFirmado As IMensajeBase = Firmar(lobjMensajeBase.MensajeBase, plngResult, cual)
                If lobjMensajeFirmado.Firmado Then
                    lobjMensajeBase.MensajeBase = lobjMensajeFirmado
                    lobjMensajeBase.RutaArchivo = pstrRutaDestino
                    lblnResultado = lobjMensajeBase.GuardaArchivo(plngResult)
                End If
            End If
            RaiseEvent FinFirmadoArchivo(pstrRutaOrigen, pstrRutaDestino, lblnResultado)
            Return 0
        Catch ex As Exception
            plngResult = glng_ERR_FIRMANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinFirmadoArchivo(pstrRutaOrigen, pstrRutaDestino, False)
            Throw ConstruyeExcepcion(mstrModName, "Firmar()", ex, plngResult, pstrRutaOrigen, pstrRutaDestino)
        End Try
    End Function

    ''' <summary>
    ''' Returns the signed clone's BufferCompletoMensaje whether or not Firmado was set; if
    ''' CargaArchivoBinary returns False, ArchivoDestino is never assigned and Nothing is returned.
    ''' plngResult is ByVal, so the signing code does not reach the caller.
    ''' </summary>
    Public Function FirmarByteArray(ByVal ArchivoOrigen() As Byte, ByVal pstrRemitente As String, ByVal pstrDestinatario As String, ByVal plngResult As Long, ByVal cual As Integer) As Byte()
        Try
            Dim ArchivoDestino As Byte()
            plngResult = 0
            Dim lobjMensajeBase As PMensajeBase = New PMensajeBase("")
            Dim lblnResultado As Boolean = False
            If lobjMensajeBase.CargaArchivoBinary(ArchivoOrigen, plngResult) Then
                lobjMensajeBase.MensajeBase.Destinatario = pstrDestinatario
                lobjMensajeBase.MensajeBase.Remitente = pstrRemitente
                Dim lobjMensajeFirmado As IMensajeBase = Firmar(lobjMensajeBase.MensajeBase, plngResult, cual)
                ArchivoDestino = lobjMensajeFirmado.BufferCompletoMensaje

            End If

            Return ArchivoDestino

        Catch ex As Exception
            plngResult = glng_ERR_FIRMANDO_MENSAJE_ARCHIVOS
            ' Only this failure path raises a file event; the success path raises none.
            RaiseEvent FinFirmadoArchivo("pstrRutaOrigen", "pstrRutaDestino", False)
            Throw ConstruyeExcepcion(mstrModName, "FirmarByteArray()", ex, plngResult, "pstrRutaOrigen", "pstrRutaDestino")
        End Try
    End Function


End Class
