Imports System.IO
Imports System.Text

Public Class PruebasMensajes

    Private ReadOnly mobjCifrador As New CifradorMensaje
    Private ReadOnly mobjDescifrador As New DescifradorMensaje
    ''' <summary>
    ''' Every call in a test shares this field, and it starts at -1, so a final check for 0 only
    ''' passes if the library wrote a result into it.
    ''' </summary>
    Private mlngRes As Long = -1

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Preparar rewrites the registry values and the
    ''' central certificate before every test.
    ''' </summary>
    Public Sub New()
        Preparar()
    End Sub

    Private Function LlaveCentral() As String
        Return New CifradorAsimetrico().CargarLlavePublicaContenedor("central", mlngRes)
    End Function

    ''' <summary>
    ''' Assigning BufferCompletoMensaje parses the bytes into a new message, so the assertions check
    ''' what was actually serialized rather than the object the library returned.
    ''' </summary>
    Private Shared Function Leer(ByVal buffer() As Byte) As MensajeBase
        Return New MensajeBase With {.BufferCompletoMensaje = buffer}
    End Function

    ''' <summary>
    ''' Each row passes the same selector to Cifrar, as a string, and to Descifrar, as a number; a
    ''' mismatched pair is covered by the 502 test below.
    ''' </summary>
    <Theory>
    <InlineData("1", 1)>
    <InlineData("0", 0)>
    Public Sub CifrarConLaLlaveConfiguradaYDescifrar(ByVal lsCS As String, ByVal cual As Integer)
        Dim cifrado As MensajeBase = Leer(mobjCifrador.Cifrar(Mensaje("hola"), mlngRes, lsCS))
        Assert.True(cifrado.Cifrado)
        ' The body must differ from the UTF-8 text, which shows that Cifrar changed the bytes and
        ' did not only set the flag.
        Assert.NotEqual("hola", Encoding.UTF8.GetString(cifrado.Cuerpo))
        Dim descifrado As IMensajeBase = mobjDescifrador.Descifrar(cifrado, mlngRes, "", cual)
        Assert.False(descifrado.Cifrado)
        Assert.Equal("hola", Encoding.UTF8.GetString(descifrado.Cuerpo))
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub CifrarConUnaLlaveDadaYDescifrarQuitandoLaFirma()
        Dim firmado As IMensajeBase = mobjCifrador.Firmar(Mensaje("dato"), mlngRes, 1)
        ' The public key comes from the branch container that Preparar names in the registry,
        ' rather than from the configured lookup.
        Dim cifrado As IMensajeBase = mobjCifrador.Cifrar(firmado, LlavePublicaSucursal(), mlngRes, 1)
        Assert.True(cifrado.Cifrado And cifrado.Firmado)
        ' The result carries neither header nor signature: a message with no flags serializes as
        ' its body alone, so its buffer equals the UTF-8 bytes of "dato".
        Dim descifrado As IMensajeBase = mobjDescifrador.Descifrar(Leer(cifrado.BufferCompletoMensaje), mlngRes, "", 1, True)
        Assert.Equal(Encoding.UTF8.GetBytes("dato"), descifrado.BufferCompletoMensaje)
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub ArchivoFirmadoYCifradoSeDescifraSeVerificaYSeLeQuitaLaFirma()
        Dim origen As String = Archivo("origen.txt", "texto del archivo")
        Dim firmado As String = Archivo("firmado.bin"), cifrado As String = Archivo("cifrado.bin")
        Dim descifrado As String = Archivo("descifrado.bin"), plano As String = Archivo("plano.txt")
        mobjCifrador.Firmar(origen, firmado, mlngRes, "sucursal", 1)
        ' The result argument is a literal 0 here, not mlngRes, and the last argument is what the
        ' next assertion finds in Remitente.
        mobjCifrador.Cifrar(firmado, cifrado, "central", 0, "1", "sucursal")
        Assert.True(Leer(File.ReadAllBytes(cifrado)).Cifrado)
        Assert.Equal("sucursal", Leer(File.ReadAllBytes(cifrado)).Remitente)
        ' Descifrar both writes the destination file and returns its bytes, and the signature must
        ' come through decryption unchanged.
        Dim bytes() As Byte = mobjDescifrador.Descifrar(cifrado, descifrado, mlngRes, "", 1)
        Assert.Equal(Leer(File.ReadAllBytes(firmado)).Firma, Leer(bytes).Firma)
        Assert.Equal("texto del archivo", Leer(File.ReadAllBytes(descifrado)).CuerpoString)
        ' The decrypted file still carries its signature, so it verifies; QuitarFirma then writes
        ' only the body, which reads back as plain text.
        Assert.True(mobjDescifrador.VerificarFirma(descifrado, mlngRes, "sucursal", "1"))
        mobjDescifrador.QuitarFirma(descifrado, plano, mlngRes)
        Assert.Equal("texto del archivo", File.ReadAllText(plano))
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub ArchivoCifradoConUnaLlaveDadaCuentaSusBytesSinFirma()
        ' "doce letras" is 11 ASCII characters, so 11 bytes in UTF-8, which is the count expected
        ' below.
        Dim origen As String = Archivo("origen.txt", "doce letras")
        Dim firmado As String = Archivo("firmado.bin"), cifrado As String = Archivo("cifrado.bin")
        mobjCifrador.Firmar(origen, firmado, "central", "x", mlngRes, "sucursal", 0)
        mobjCifrador.Cifrar(firmado, cifrado, "central", "sucursal", LlaveCentral(), mlngRes, 0)
        Assert.True(Leer(File.ReadAllBytes(cifrado)).Firmado)
        ' The count is 11, the body's length with no signature, and afterwards the encrypted
        ' source file must no longer exist.
        Assert.Equal(11, mobjDescifrador.CuentaBytesDescifrados(cifrado, Archivo("cuenta.bin"), mlngRes, "", True, True))
        Assert.False(File.Exists(cifrado))
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub ArchivoDescifradoConOtraLlaveDa502YNoEscribeDestino()
        Dim cifrado As String = Archivo("cifrado.bin"), destino As String = Archivo("destino.bin")
        ' Encrypted with "1" but decrypted below with 0, so decryption has to fail.
        mobjCifrador.Cifrar(Archivo("origen.txt", "texto"), cifrado, "central", 0, "1")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() mobjDescifrador.Descifrar(cifrado, destino, mlngRes, "", 0))
        Assert.Contains("502: Error al descifrar el archivo " & cifrado & " en " & destino & ".", ex.Message)
        Assert.Equal(502L, mlngRes)
        ' On failure the code 502 appears both in the message, with both paths, and in mlngRes,
        ' and no destination file is left behind.
        Assert.False(File.Exists(destino))
    End Sub

    <Fact>
    Public Sub ArreglosDeBytesSeCifranYSeDescifran()
        Dim datos() As Byte = Encoding.UTF8.GetBytes("arreglo de bytes")
        ' The encrypted result is a serialized message with Cifrado set, while DescifrarByteArray
        ' returns only the original bytes.
        Dim cifrado() As Byte = mobjCifrador.CifrarByteArray(datos, "sucursal", "central", mlngRes, "0")
        Assert.True(Leer(cifrado).Cifrado)
        Assert.Equal(0L, mlngRes)
        Assert.Equal(datos, mobjDescifrador.DescifrarByteArray(cifrado, mlngRes, "", 0))
        Dim destino As String = Archivo("ida-y-vuelta.bin")
        ' The file written to destino must hold the original plain bytes.
        mobjCifrador.CifrarByteArrayTest(datos, "sucursal", "central", 0, 0, "1", destino, 1)
        Assert.Equal(datos, File.ReadAllBytes(destino))
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub ArregloFirmadoSeVerificaYSeLeQuitaLaFirma()
        Dim datos() As Byte = Encoding.UTF8.GetBytes("arreglo firmado")
        Dim firmado() As Byte = mobjCifrador.FirmarByteArray(datos, "sucursal", "central", 0, 1)
        ' The signature is read out of the serialized result and passed back separately to the
        ' verifier.
        Dim firma() As Byte = Leer(firmado).Firma
        Assert.True(mobjDescifrador.VerificarFirmaByteArray(firmado, firma, mlngRes, "sucursal", "1"))
        Assert.Equal(datos, mobjDescifrador.QuitarFirmaByteArray(firmado, mlngRes))
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub MensajeFirmadoConKeyPairSeVerificaConSuLlavePublicaYAlteradoNo()
        Dim firmado As IMensajeBase = mobjCifrador.Firmar(Mensaje("original"), mlngRes, 0)
        Assert.True(mobjDescifrador.VerificarFirma(firmado, LlaveCentral(), mlngRes, "0"))
        firmado.Cuerpo = Encoding.UTF8.GetBytes("alterado")
        ' Changing only the body after signing makes verification return False without throwing,
        ' and mlngRes stays 0.
        Assert.False(mobjDescifrador.VerificarFirma(firmado, LlaveCentral(), mlngRes, "0"))
        Assert.Equal(0L, mlngRes)
    End Sub

    <Fact>
    Public Sub MensajeFirmadoPorLaSucursalSeVerificaYSeLeQuitaLaFirma()
        Dim firmado As IMensajeBase = mobjCifrador.Firmar(Mensaje("original"), mlngRes, 1)
        Assert.True(mobjDescifrador.VerificarFirma(firmado, mlngRes, "sucursal", "1"))
        Dim sinFirma As IMensajeBase = mobjDescifrador.QuitarFirma(firmado, mlngRes)
        Assert.False(sinFirma.Firmado)
        ' QuitarFirma returns a new message; the original keeps its Firmado flag.
        Assert.True(firmado.Firmado)
        Assert.Equal(Encoding.UTF8.GetBytes("original"), sinFirma.BufferCompletoMensaje)
        Assert.Equal(0L, mlngRes)
    End Sub

End Class
