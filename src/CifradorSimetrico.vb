Imports System.IO
Imports System.Security.Cryptography

Public Class CifradorSimetrico

    Private Const mstrModName As String = "CifradorSimetrico"

    ''' <summary>
    ''' Error codes count up from this base: 201 for key generation, 202 for encryption and 203 for
    ''' decryption. Callers get them through plngResult and through the thrown exception.
    ''' </summary>
    Private Const glng_ERR_BASE As Long = 200
    Public Const glng_ERR_GENERANDO_LLAVE As Long = 201
    Public Const glng_ERR_CIFRANDO_MENSAJE As Long = 202
    Public Const glng_ERR_DESCIFRANDO_MENSAJE As Long = 203

    ''' <summary>
    ''' Cifrar raises InicioCifrado before it does any work. It raises FinCifrado once at the end,
    ''' with the ciphertext and True on success, or with Nothing and False on failure.
    ''' </summary>
    Public Event InicioCifrado(ByVal pabBuffer() As Byte, ByVal pabLlave() As Byte, ByVal pabIV() As Byte)
    Public Event FinCifrado(ByVal pabBuffer() As Byte, ByVal pabBufferCifrado() As Byte, ByVal pabLlave() As Byte, ByVal pabIV() As Byte, ByVal pblnResultado As Boolean)
    
''' <summary>
''' Encrypts the whole buffer with Triple DES by writing it through a CryptoStream into memory and
''' then copying the result out. The key and IV are used as supplied, so Descifrar needs the same
''' pair to recover the data.
''' </summary>
Public Function Cifrar(ByVal pabBuffer() As Byte, ByVal pabLlave() As Byte, ByVal pabIV() As Byte, ByRef plngResult As Long) As Byte()

    Dim rByteBuffer As Byte()
    Dim rDES As TripleDESCryptoServiceProvider
    Dim rEncryptor As ICryptoTransform
    Dim rCsStream As CryptoStream
    Dim rMemoryStream As MemoryStream

    Try

    ' Reset first so that a successful call leaves 0 even if the variable held an earlier code.
    plngResult = 0

    RaiseEvent InicioCifrado(pabBuffer, pabLlave, pabIV)

    rDES = New  _
        TripleDESCryptoServiceProvider()
    rEncryptor = rDES.CreateEncryptor(pabLlave, pabIV)
    rMemoryStream = New MemoryStream
    rCsStream = New CryptoStream(rMemoryStream, _
        rEncryptor, _
        CryptoStreamMode.Write)
    rCsStream.Write(pabBuffer, 0, pabBuffer.Length)
    ' FlushFinalBlock pads and writes the last block. With the default PKCS7 padding, a 10-byte
    ' input gives 16 bytes, and an 8-byte input also gives 16.
    rCsStream.FlushFinalBlock()

    ' Rewind, because writing left the position at the end and Read would otherwise return
    ' nothing.
    rMemoryStream.Position = 0

    '2GB
    ReDim rByteBuffer(0 To CInt(rMemoryStream.Length - 1))
    ' The CInt conversions need the output length to fit in an Integer. The array is sized to
    ' exactly that length.
    rMemoryStream.Read(rByteBuffer, 0, CInt(rMemoryStream.Length))
    rCsStream.Close()

    RaiseEvent FinCifrado(pabBuffer, rByteBuffer, pabLlave, pabIV, True)

    Return rByteBuffer

    Catch ex As Exception

    ' The code is stored before the exception is rethrown, so a caller that catches it can still
    ' read plngResult.
    plngResult = glng_ERR_CIFRANDO_MENSAJE

    RaiseEvent FinCifrado(pabBuffer, Nothing, pabLlave, pabIV, False)

    Throw ConstruyeExcepcion(mstrModName, "Cifrar()", ex, glng_ERR_CIFRANDO_MENSAJE)

    End Try

End Function

    Public Event InicioDescifrado(ByVal pabBufferCifrado() As Byte, ByVal pabLlave() As Byte, ByVal pabIV() As Byte)
    Public Event FinDescifrado(ByVal pabBufferCifrado() As Byte, ByVal pabBuffer() As Byte, ByVal pabLlave() As Byte, ByVal pabIV() As Byte, ByVal pblnResultado As Boolean)

''' <summary>
''' Works like Cifrar but with a decryptor. FlushFinalBlock checks and strips the padding, so a
''' wrong key or IV, or damaged input, makes it throw. That failure ends in the Catch with code 203.
''' </summary>
Public Function Descifrar(ByVal pabBuffer() As Byte, ByVal pabLlave() As Byte, ByVal pabIV() As Byte, ByRef plngResult As Long) As Byte()

    Dim rByteBuffer As Byte()
    Dim rDES As TripleDESCryptoServiceProvider
    Dim rDecryptor As ICryptoTransform
    Dim rCsStream As CryptoStream
    Dim rMemoryStream As MemoryStream

    Try

    plngResult = 0

    RaiseEvent InicioDescifrado(pabBuffer, pabLlave, pabIV)

    rDES = New TripleDESCryptoServiceProvider()
    rDecryptor = rDES.CreateDecryptor(pabLlave, pabIV)
    rMemoryStream = New MemoryStream
    rCsStream = New CryptoStream(rMemoryStream, _
        rDecryptor, _
        CryptoStreamMode.Write)
    rCsStream.Write(pabBuffer, 0, pabBuffer.Length)
    rCsStream.FlushFinalBlock()

    rMemoryStream.Position = 0
    '2 GB
    ReDim rByteBuffer(0 To CInt(rMemoryStream.Length - 1))
    rMemoryStream.Read(rByteBuffer, 0, CInt(rMemoryStream.Length))

    rCsStream.Close()

    RaiseEvent FinDescifrado(pabBuffer, rByteBuffer, pabLlave, pabIV, True)

    Return rByteBuffer

    Catch ex As Exception

    plngResult = glng_ERR_DESCIFRANDO_MENSAJE

    RaiseEvent FinDescifrado(pabBuffer, Nothing, pabLlave, pabIV, False)

    Throw ConstruyeExcepcion(mstrModName, "DescifrarBytes()", ex, glng_ERR_DESCIFRANDO_MENSAJE)

    End Try

End Function

Private Const mstrLlaveXMLToken As String = "Key"
Private Const mstrIVXMLToken As String = "IV"

    Public Event InicioGeneracionLlave()
    Public Event FinGeneracionLlave(ByVal pabLlave() As Byte, ByVal pabIV() As Byte, ByVal pblnResultado As Boolean)

''' <summary>
''' Makes a new random Triple DES key and IV and returns them through the ByRef arguments. The
''' function returns 0 on success and throws on failure, so its return value never holds an error
''' code.
''' </summary>
Public Function GenerarLlave(ByRef pabLlave() As Byte, ByRef pabIV() As Byte, ByRef plngResult As Long) As Long

    '*****************************************************************
    ' Purpose     : Generar llave y vector inicializacion
    ' In          :
    ' Out         : Llave y vector inicializacion
    ' Error Codes : glng_ERR_GENERANDO_LLAVE
    '*****************************************************************

    Dim rDES As TripleDESCryptoServiceProvider

    Try

    plngResult = 0

    RaiseEvent InicioGeneracionLlave()

    'Generamos la llave simetrica y el vector de inicializacion
    rDES = New TripleDESCryptoServiceProvider()
    rDES.GenerateKey()
    rDES.GenerateIV()
    ' With the provider's default 192-bit key size, the key is 24 bytes and the IV is 8 bytes,
    ' which is what Cifrar and Descifrar take.
    pabLlave = rDES.Key
    pabIV = rDES.IV

    RaiseEvent FinGeneracionLlave(pabLlave, pabIV, True)

    Return 0

    Catch ex As Exception

    plngResult = glng_ERR_GENERANDO_LLAVE

    RaiseEvent FinGeneracionLlave(Nothing, Nothing, False)

    Throw ConstruyeExcepcion(mstrModName, "GenerarLlave()", ex, glng_ERR_GENERANDO_LLAVE)

    End Try

End Function

End Class
