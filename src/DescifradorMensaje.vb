' Decrypts messages, strips their signatures and verifies signatures, accepting an IMensajeBase, a
' file path loaded through PMensajeBase, or a raw byte array. The path and byte-array variants of
' decryption and signature removal, and the path variant of verification, load the message and
' hand it to the IMensajeBase overloads. Decryption recovers the symmetric key and IV with
' CifradorAsimetrico and a key container, then the body with CifradorSimetrico. Status travels in
' a ByRef Long that each step checks before going on and that every Catch sets to a code from 501
' to 505 before throwing, while most operations also raise start and end events.
Imports System.Security.Cryptography
Imports Microsoft.Win32
''' <summary>
''' Inheriting CoreCifrado supplies ObjPersistencia, which in this class only
''' ObtenerLlavePublicaRemitente uses.
''' </summary>
Public Class DescifradorMensaje
    Inherits CoreCifrado

	Private Const mstrModName As String = "DescifradorMensaje"
	''' <summary>
	''' Both this base and mstrModName are Private in each class, so they do not clash with
	''' CoreCifrado's; the codes here run from 501 to 505, e.g. 500 + 4 = 504 for signature checks.
	''' </summary>
	Private Const glng_ERR_BASE As Long = 500
	Public Const glng_ERR_DESCIFRANDO_MENSAJE As Long = glng_ERR_BASE + 1
	Public Const glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS As Long = glng_ERR_BASE + 2
	Public Const glng_ERR_OBTENIENDO_LLAVE_PUBLICA As Long = glng_ERR_BASE + 3
	Public Const glng_ERR_VERIFICANDO_FIRMA As Long = glng_ERR_BASE + 4
	Public Const glng_ERR_VERIFICANDO_FIRMA_ARCHIVO As Long = glng_ERR_BASE + 5

	''' <summary>
	''' pMensajeDescifrado is ByRef, so a handler that assigns it replaces the variable that
	''' Descifrar and QuitarFirma return right after raising the event.
	''' </summary>
	Public Event FinDescifrado(ByVal pMensaje As IMensajeBase, ByRef pMensajeDescifrado As IMensajeBase, ByVal pblnResultado As Boolean)
	Public Event FinVerificacionFirma(ByVal pMensaje As IMensajeBase, ByVal pblnResultado As Boolean)
	Public Event InicioVerificacionFirma(ByVal pMensaje As IMensajeBase)

	Public Event FinVerificacionFirmaArchivo(ByVal pstrArchivoOrigen As String, ByVal pblnResultado As Boolean)
	Public Event InicioVerificacionFirmaArchivo(ByVal pstrArchivoOrigen As String)

	Public Event FinDescifradoArchivo(ByVal pstrArchivoOrigen As String, ByVal pstrArchivoDestino As String, ByVal pblnResultado As Boolean)
	Public Event InicioDescifradoArchivo(ByVal pstrArchivoOrigen As String, ByVal pstrArchivoDestino As String)
	Public Event InicioDescifrado(ByVal pMensaje As IMensajeBase)

    ''' <summary>
    ''' Looks the key up by the message's Usuario; plngResult carries the persistence layer's
    ''' status, and a missing persistence object or message ends in code 503.
    ''' </summary>
    Public Function ObtenerLlavePublicaRemitente(ByVal pobjMensajeBase As IMensajeBase, ByRef plngResult As Long, ByVal lsCS As String) As String
        Try
            plngResult = 0
            Return ObjPersistencia.ObtenerLlavePublica(pobjMensajeBase.Usuario, plngResult, lsCS)
        Catch ex As Exception
            plngResult = glng_ERR_OBTENIENDO_LLAVE_PUBLICA
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "ObtenerLlavePublicaRemitente()", ex, glng_ERR_OBTENIENDO_LLAVE_PUBLICA)
        End Try
    End Function
    ''' <summary>
    ''' Works on the object Clon returns, not on pMensaje. Clon runs before the Try and also sets
    ''' plngResult, so a throwing Clon is neither wrapped nor announced, and a nonzero Clon result
    ''' skips all work but still raises FinDescifrado with False.
    ''' </summary>
    Public Function Descifrar(ByVal pMensaje As IMensajeBase, ByRef plngResult As Long, ByVal ContenerdorllavePublica As String, ByRef cual As Integer, Optional ByVal pblnEliminarFirma As Boolean = False) As IMensajeBase
        Dim objMensajeDescifrado As IMensajeBase
        objMensajeDescifrado = pMensaje.Clon(plngResult)
        Try
            If plngResult = 0 Then
                RaiseEvent InicioDescifrado(pMensaje)
                ' Messages not marked as encrypted skip straight to the optional signature
                ' removal.
                If objMensajeDescifrado.Cifrado Then
                    Dim objCifradorSimetrico As New CifradorSimetrico
                    Dim objCifradorAsimetrico As New CifradorAsimetrico
                    ' The symmetric key and the IV are each held asymmetrically encrypted and are
                    ' recovered with the same container and the ByRef cual; each later step runs
                    ' only if the previous one left plngResult at 0.
                    objMensajeDescifrado.LlaveSimetrica = objCifradorAsimetrico.Descifrar(objMensajeDescifrado.LlaveSimetrica, ContenerdorllavePublica, plngResult, cual)
                    If plngResult = 0 Then
                        objMensajeDescifrado.IV = objCifradorAsimetrico.Descifrar(objMensajeDescifrado.IV, ContenerdorllavePublica, plngResult, cual)
                        If plngResult = 0 Then
                            ' Needs both the key and the IV recovered above, which is why the body
                            ' comes last.
                            objMensajeDescifrado.Cuerpo = objCifradorSimetrico.Descifrar(objMensajeDescifrado.Cuerpo, objMensajeDescifrado.LlaveSimetrica, objMensajeDescifrado.IV, plngResult)
                            If plngResult = 0 Then
                                ' Cifrado turns False only after all three steps succeed; the path
                                ' and byte-array wrappers use Not Cifrado as their success test.
                                objMensajeDescifrado.Cifrado = False
                            End If
                        End If
                    End If
                End If
                ' Gated only on the Clon result, not on the decryption steps, so it also runs when
                ' decryption stopped with a nonzero code.
                If pblnEliminarFirma Then
                    objMensajeDescifrado.EliminarFirma(plngResult)
                End If
            End If
            RaiseEvent FinDescifrado(pMensaje, objMensajeDescifrado, plngResult = 0)
            Return objMensajeDescifrado
        Catch ex As Exception
            ' Handlers receive the clone as it stood when the exception hit, possibly with only
            ' the key or the IV decrypted.
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE
            RaiseEvent FinDescifrado(pMensaje, objMensajeDescifrado, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "Descifrar()", ex, glng_ERR_DESCIFRANDO_MENSAJE)
        End Try
    End Function

    ''' <summary>
    ''' Returns the length of the decrypted buffer. The destination path is only stored on the
    ''' object; no file is written here. Once the message decrypts, pblnBorraOrigen deletes the source.
    ''' </summary>
    Public Function CuentaBytesDescifrados(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByRef plngResult As Long, ByVal ContenerdorllavePublica As String, Optional ByVal pblnEliminarFirma As Boolean = False, Optional ByVal pblnBorraOrigen As Boolean = False) As Integer
        ' Stays Nothing unless the message loads and ends up decrypted; in that case reading its
        ' Length below throws, and the Catch reports code 502 instead of returning a count.
        Dim pbytMensajeDescifrado() As Byte
        Try
            plngResult = 0
            RaiseEvent InicioDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino)
            Dim objMensajeOriginal As New PMensajeBase(pstrRutaOrigen)
            Dim pblnResultado As Boolean = False

            If objMensajeOriginal.CargaArchivo(plngResult) Then
                ' The literal 0 reaches the ByRef cual parameter as a temporary, so whatever the
                ' decryptors put there is discarded.
                Dim objMensajeDescifrado As IMensajeBase = Descifrar(objMensajeOriginal.MensajeBase, plngResult, ContenerdorllavePublica, 0, pblnEliminarFirma)
                If Not objMensajeDescifrado.Cifrado Then
                    objMensajeOriginal.MensajeBase = objMensajeDescifrado
                    objMensajeOriginal.RutaArchivo = pstrRutaDestino
                    pblnResultado = True
                    ' The decrypted bytes are already held by the object, so removing the source
                    ' here does not lose them.
                    If pblnResultado And pblnBorraOrigen Then
                        IO.File.Delete(pstrRutaOrigen)
                    End If
                    pbytMensajeDescifrado = objMensajeOriginal.MensajeBase.BufferCompletoMensaje
                End If
            End If
            RaiseEvent FinDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino, pblnResultado)
            Return pbytMensajeDescifrado.Length
        Catch ex As Exception
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "Descifrar()", ex, glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS, pstrRutaOrigen, pstrRutaDestino)
        End Try
    End Function


    Public Function Descifrar(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByRef plngResult As Long, ByVal ContenerdorllavePublica As String, ByRef cual As Integer, Optional ByVal pblnEliminarFirma As Boolean = False, Optional ByVal pblnBorraOrigen As Boolean = False) As Byte()
        ' Returned as Nothing, without an exception, when loading fails or the message stays
        ' encrypted, so callers must check both this and plngResult.
        Dim pbytMensajeDescifrado() As Byte
        Try
            plngResult = 0
            RaiseEvent InicioDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino)
            Dim objMensajeOriginal As New PMensajeBase(pstrRutaOrigen)
            Dim pblnResultado As Boolean = False

            If objMensajeOriginal.CargaArchivo(plngResult) Then
                ' cual passes through ByRef, so the caller sees what the asymmetric decryption
                ' left in it.
                Dim objMensajeDescifrado As IMensajeBase = Descifrar(objMensajeOriginal.MensajeBase, plngResult, ContenerdorllavePublica, cual, pblnEliminarFirma)
                If Not objMensajeDescifrado.Cifrado Then
                    objMensajeOriginal.MensajeBase = objMensajeDescifrado
                    objMensajeOriginal.RutaArchivo = pstrRutaDestino
                    ' The save's code overwrites the decryption status. The source is deleted only
                    ' when the save reports True, yet the buffer below is returned either way.
                    pblnResultado = objMensajeOriginal.GuardaArchivo(plngResult)
                    If pblnResultado And pblnBorraOrigen Then
                        IO.File.Delete(pstrRutaOrigen)
                    End If
                    pbytMensajeDescifrado = objMensajeOriginal.MensajeBase.BufferCompletoMensaje
                End If
            End If
            RaiseEvent FinDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino, pblnResultado)
        Catch ex As Exception
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "Descifrar()", ex, glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS, pstrRutaOrigen, pstrRutaDestino)
        End Try
        Return pbytMensajeDescifrado
    End Function

    Public Function DescifrarByteArray(ByVal Mensaje() As Byte, ByRef plngResult As Long, ByVal ContenerdorllavePublica As String, ByRef cual As Integer) As Byte()
        Dim pbytMensajeDescifrado() As Byte
        Try
            plngResult = 0
            ' The message comes from memory, so the bytes are loaded directly below rather than
            ' from a file.
            Dim objMensajeOriginal As New PMensajeBase("")
            Dim pblnResultado As Boolean = False

            ' Nothing else in this method sets pblnResultado, so FinDescifradoArchivo reports
            ' whatever the load call left in it, not whether decryption worked.
            If objMensajeOriginal.CargaArchivoBinary(Mensaje, pblnResultado) Then
                Dim objMensajeDescifrado As IMensajeBase = Descifrar(objMensajeOriginal.MensajeBase, plngResult, ContenerdorllavePublica, cual, False)
                If Not objMensajeDescifrado.Cifrado Then
                    pbytMensajeDescifrado = objMensajeDescifrado.BufferCompletoMensaje
                End If
            End If
            RaiseEvent FinDescifradoArchivo("pstrRutaOrigen", "pstrRutaDestino", pblnResultado)
            Return pbytMensajeDescifrado
        Catch ex As Exception
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinDescifradoArchivo("pstrRutaOrigen", "pstrRutaDestino", False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "Descifrar()", ex, glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS, "pstrRutaOrigen", "pstrRutaDestino")
        End Try
    End Function


    ''' <summary>
    ''' Returns 0 on every path that does not throw; the outcome is in plngResult and in the flag
    ''' passed to FinDescifradoArchivo.
    ''' </summary>
    Public Function QuitarFirma(ByVal pstrRutaOrigen As String, ByVal pstrRutaDestino As String, ByRef plngResult As Long, Optional ByVal pblnEliminarFirma As Boolean = False, Optional ByVal pblnBorraOrigen As Boolean = False) As Long
        Try
            plngResult = 0
            RaiseEvent InicioDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino)
            Dim objMensajeOriginal As New PMensajeBase(pstrRutaOrigen)
            Dim pblnResultado As Boolean = False

            If objMensajeOriginal.CargaArchivo(plngResult) Then
                ' The IMensajeBase overload works on a clone and raises InicioDescifrado and
                ' FinDescifrado between this method's file events.
                Dim objMensajeSinFirma As IMensajeBase = QuitarFirma(objMensajeOriginal.MensajeBase, plngResult)
                ' Success is judged by Firmado turning False, and only then is the unsigned
                ' message saved under the destination path.
                If Not objMensajeSinFirma.Firmado Then
                    objMensajeOriginal.MensajeBase = objMensajeSinFirma
                    objMensajeOriginal.RutaArchivo = pstrRutaDestino
                    pblnResultado = objMensajeOriginal.GuardaArchivo(plngResult)
                End If
            End If
            RaiseEvent FinDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino, pblnResultado)
            Return 0
        Catch ex As Exception
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinDescifradoArchivo(pstrRutaOrigen, pstrRutaDestino, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "QuitarFirma()", ex, glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS, pstrRutaOrigen, pstrRutaDestino)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when loading fails or the signature is still present; as in
    ''' DescifrarByteArray, the event reports the load call's flag.
    ''' </summary>
    Public Function QuitarFirmaByteArray(ByVal Mensaje() As Byte, ByRef plngResult As Long, Optional ByVal pblnEliminarFirma As Boolean = False, Optional ByVal pblnBorraOrigen As Boolean = False) As Byte()
        Dim pMensajeSinFirma() As Byte
        Try
            plngResult = 0
            Dim objMensajeOriginal As New PMensajeBase("")
            Dim pblnResultado As Boolean = False
            If objMensajeOriginal.CargaArchivoBinary(Mensaje, pblnResultado) Then
                Dim objMensajeSinFirma As IMensajeBase = QuitarFirma(objMensajeOriginal.MensajeBase, plngResult)
                If Not objMensajeSinFirma.Firmado Then
                    pMensajeSinFirma = objMensajeSinFirma.BufferCompletoMensaje
                End If
            End If
            RaiseEvent FinDescifradoArchivo("pstrRutaOrigen", "pstrRutaDestino", pblnResultado)
            Return pMensajeSinFirma
        Catch ex As Exception
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS
            RaiseEvent FinDescifradoArchivo("pstrRutaOrigen", "pstrRutaDestino", False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "QuitarFirmaByteArray()", ex, glng_ERR_DESCIFRANDO_MENSAJE_ARCHIVOS, "pstrRutaOrigen", "pstrRutaDestino")
        End Try
    End Function
    ''' <summary>
    ''' Reuses the decryption events, so handlers of InicioDescifrado and FinDescifrado also see
    ''' signature removals; as in Descifrar, Clon runs outside the Try.
    ''' </summary>
    Public Function QuitarFirma(ByVal pMensaje As IMensajeBase, ByRef plngResult As Long) As IMensajeBase
        Dim objMensaje As IMensajeBase
        objMensaje = pMensaje.Clon(plngResult)
        Try
            If plngResult = 0 Then
                RaiseEvent InicioDescifrado(pMensaje)
                objMensaje.EliminarFirma(plngResult)
            End If
            RaiseEvent FinDescifrado(pMensaje, objMensaje, plngResult = 0)
            Return objMensaje
        Catch ex As Exception
            plngResult = glng_ERR_DESCIFRANDO_MENSAJE
            RaiseEvent FinDescifrado(pMensaje, objMensaje, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "QuitarFirma()", ex, glng_ERR_DESCIFRANDO_MENSAJE)
        End Try
    End Function

    Public Function VerificarFirmaByteArray(ByVal pMensajeFirmado() As Byte, ByVal pFirma() As Byte, ByRef plngResult As Long, ByVal UserId As String, ByVal lsCS As String) As Boolean
        ' Typed Object, so firma, Usuario and BufferCompletoMensaje are resolved by late binding
        ' at run time; it reaches InicioVerificacionFirma before any of them is filled in.
        Dim objMensaje As Object = New MensajeBase
        Dim objCifradorAsimetrico As CifradorAsimetrico
        Dim objCspParams As CspParameters
        Dim pblnResultado As Boolean
        Try
            plngResult = 0
            RaiseEvent InicioVerificacionFirma(objMensaje)
            objCifradorAsimetrico = New CifradorAsimetrico()
            objCspParams = New CspParameters()
            objMensaje.BufferCompletoMensaje = pMensajeFirmado
            objMensaje.firma = pFirma
            objMensaje.Usuario = UserId

            Dim regKey As RegistryKey
            ' The key container name comes from the local machine registry; a missing key or
            ' KeyRing value makes the dereference fail, which lands in the Catch with code 504.
            regKey = Registry.LocalMachine.OpenSubKey("Software\\IDCertificateStorage", False)
            Dim xmlPublic As String
            objCspParams.KeyContainerName = regKey.GetValue("KeyRing").ToString
            ' This picks the container's signature key pair, not its exchange pair.
            objCspParams.KeyNumber = KeyNumber.Signature
            ' Only the public half is exported as XML and the provider is cleared at once;
            ' verification then works from that XML, not from the container.
            Dim rsaObtenidaKey As RSA = New RSACryptoServiceProvider(objCspParams)
            xmlPublic = rsaObtenidaKey.ToXmlString(False)
            regKey.Close()
            rsaObtenidaKey.Clear()
            If plngResult = 0 Then
                pblnResultado = objCifradorAsimetrico.VerificarDatosFirmados(objMensaje, objMensaje.Firma, xmlPublic, plngResult)
                ' True only when the verifier says so and also leaves plngResult at 0; a True
                ' answer with a nonzero code still counts as failure.
                pblnResultado = pblnResultado And plngResult = 0
            End If
            RaiseEvent FinVerificacionFirma(objMensaje, pblnResultado)
            Return pblnResultado
        Catch ex As Exception
            plngResult = glng_ERR_VERIFICANDO_FIRMA
            RaiseEvent FinVerificacionFirma(objMensaje, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "VerificarFirma()", ex, glng_ERR_VERIFICANDO_FIRMA)
        End Try
    End Function

    ''' <summary>
    ''' Same registry route as VerificarFirmaByteArray, but it reads the KeyRingSucursal container
    ''' and writes UserId into the caller's message before verifying.
    ''' </summary>
    Public Function VerificarFirma(ByVal pMensaje As IMensajeBase, ByRef plngResult As Long, ByVal UserId As String, ByVal lsCS As String) As Boolean
        Dim objCifradorAsimetrico As CifradorAsimetrico
        Dim objCspParams As New CspParameters()
        Dim pblnResultado As Boolean
        Try
            plngResult = 0
            RaiseEvent InicioVerificacionFirma(pMensaje)
            objCifradorAsimetrico = New CifradorAsimetrico()
            pMensaje.Usuario = UserId
            Dim regKey As RegistryKey
            regKey = Registry.LocalMachine.OpenSubKey("Software\\IDCertificateStorage", False)
            Dim xmlPublic As String
            objCspParams.KeyContainerName = regKey.GetValue("KeyRingSucursal").ToString
            objCspParams.KeyNumber = KeyNumber.Signature
            Dim rsaObtenidaKey As RSA = New RSACryptoServiceProvider(objCspParams)
            xmlPublic = rsaObtenidaKey.ToXmlString(False)
            regKey.Close()
            rsaObtenidaKey.Clear()
            If plngResult = 0 Then
                pblnResultado = objCifradorAsimetrico.VerificarDatosFirmados(pMensaje, pMensaje.Firma, xmlPublic, plngResult)
                pblnResultado = pblnResultado And plngResult = 0
            End If
            RaiseEvent FinVerificacionFirma(pMensaje, pblnResultado)
            Return pblnResultado
        Catch ex As Exception
            plngResult = glng_ERR_VERIFICANDO_FIRMA
            RaiseEvent FinVerificacionFirma(pMensaje, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "VerificarFirma()", ex, glng_ERR_VERIFICANDO_FIRMA)
        End Try
    End Function
    ''' <summary>
    ''' Skips the registry: the caller supplies the public key as the same kind of string that the
    ''' registry overloads export with ToXmlString.
    ''' </summary>
    Public Function VerificarFirma(ByVal pMensaje As IMensajeBase, ByVal pstrLlavePublicaRemitente As String, ByRef plngResult As Long, ByVal lsCS As String) As Boolean
        Dim objCifradorAsimetrico As CifradorAsimetrico
        Dim pblnResultado As Boolean
        Try
            plngResult = 0
            RaiseEvent InicioVerificacionFirma(pMensaje)
            objCifradorAsimetrico = New CifradorAsimetrico()
            If plngResult = 0 Then
                pblnResultado = objCifradorAsimetrico.VerificarDatosFirmados(pMensaje, pMensaje.Firma, pstrLlavePublicaRemitente, plngResult)
                pblnResultado = pblnResultado And plngResult = 0
            End If
            RaiseEvent FinVerificacionFirma(pMensaje, pblnResultado)
            Return pblnResultado
        Catch ex As Exception
            plngResult = glng_ERR_VERIFICANDO_FIRMA
            RaiseEvent FinVerificacionFirma(pMensaje, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "VerificarFirma()", ex, glng_ERR_VERIFICANDO_FIRMA)
        End Try
    End Function
    ''' <summary>
    ''' Loads the file and defers to the registry overload, so both file and message events fire. An
    ''' exception inside that overload arrives already wrapped with 504 and is wrapped again with
    ''' 505, which also overwrites plngResult.
    ''' </summary>
    Public Function VerificarFirma(ByVal pstrRutaOrigen As String, ByRef plngResult As Long, ByVal UserId As String, ByVal lsCS As String) As Boolean
        Dim objMensajeOriginal As New PMensajeBase(pstrRutaOrigen)
        Dim pblnResultado As Boolean
        Try
            plngResult = 0
            RaiseEvent InicioVerificacionFirmaArchivo(pstrRutaOrigen)
            ' A load failure skips verification and returns False, with the load's code left in
            ' plngResult.
            If objMensajeOriginal.CargaArchivo(plngResult) Then
                pblnResultado = VerificarFirma(objMensajeOriginal.MensajeBase, plngResult, UserId, lsCS)
                pblnResultado = pblnResultado And plngResult = 0
            End If
            RaiseEvent FinVerificacionFirmaArchivo(pstrRutaOrigen, pblnResultado)
            Return pblnResultado
        Catch ex As Exception
            plngResult = glng_ERR_VERIFICANDO_FIRMA_ARCHIVO
            RaiseEvent FinVerificacionFirmaArchivo(pstrRutaOrigen, False)
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "VerificarFirma()", ex, glng_ERR_VERIFICANDO_FIRMA_ARCHIVO, pstrRutaOrigen)
        End Try
    End Function
End Class
