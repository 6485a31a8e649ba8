Imports System.IO
Imports System.Text

''' <summary>
''' The exception text starts with module and procedure, then the number with its description, where
''' the extra argument fills in the name, and it carries the cause's text when a cause is given.
''' </summary>
Public Class PruebasExcepciones

    <Fact>
    Public Sub ConstruyeExcepcionLlevaNumeroDescripcionYCausa()
        Dim ex As Exception = Excepciones.ConstruyeExcepcion("Modulo", "Proc()", New IOException("causa"), 701, "ana")
        Assert.StartsWith("Modulo.Proc(): 701: Error al obtener la llave pública del destinatario ana.", ex.Message)
        Assert.Contains("causa", ex.Message)
        ' A Nothing cause still yields the same prefix.
        Dim sinCausa As Exception = Excepciones.ConstruyeExcepcion("Modulo", "Proc()", Nothing, 701, "ana")
        Assert.StartsWith("Modulo.Proc(): 701: Error al obtener la llave pública del destinatario ana.", sinCausa.Message)
    End Sub

    <Fact>
    Public Sub NumeroCeroOmiteLaDescripcion()
        ' With number 0 no description is written; the cause's type name and message follow the
        ' prefix directly.
        Dim ex As Exception = Excepciones.ConstruyeExcepcion("Modulo", "Proc()", New IOException("causa"), 0)
        Assert.StartsWith("Modulo.Proc(): System.IO.IOException: causa", ex.Message)
    End Sub

End Class

''' <summary>
''' Handlers attached with AddHandler record which events CifradorSimetrico raises and with what
''' success flag.
''' </summary>
Public Class PruebasCifradorSimetrico

    <Fact>
    Public Sub GenerarLlaveDaLlaveEIVDeTripleDES()
        Dim llave() As Byte = Nothing, iv() As Byte = Nothing, res As Long = -1, fin As Boolean
        Dim cifrador As New CifradorSimetrico
        AddHandler cifrador.FinGeneracionLlave, Sub(l, v, ok) fin = ok
        cifrador.GenerarLlave(llave, iv, res)
        ' 24 bytes is a three-key TripleDES key and 8 bytes is its block size, so the IV matches
        ' one block.
        Assert.Equal({24, 8, 0}, {llave.Length, iv.Length, CInt(res)})
        Assert.True(fin)
    End Sub

    <Fact>
    Public Sub CifrarYDescifrarRecuperanElTexto()
        Dim llave() As Byte = Nothing, iv() As Byte = Nothing, res As Long, eventos As New List(Of String)
        Dim cifrador As New CifradorSimetrico
        AddHandler cifrador.InicioCifrado, Sub(b, l, v) eventos.Add("InicioCifrado")
        AddHandler cifrador.FinDescifrado, Sub(c, b, l, v, ok) eventos.Add("FinDescifrado " & ok)
        cifrador.GenerarLlave(llave, iv, res)
        Dim plano() As Byte = Encoding.UTF8.GetBytes("mensaje secreto")
        Dim cifrado() As Byte = cifrador.Cifrar(plano, llave, iv, res)
        Assert.NotEqual(plano, cifrado)
        Assert.Equal(plano, cifrador.Descifrar(cifrado, llave, iv, res))
        ' Only InicioCifrado and FinDescifrado are handled, so the list must hold exactly those
        ' two entries in call order, the second reporting success.
        Assert.Equal({"InicioCifrado", "FinDescifrado True"}, eventos)
    End Sub

    <Fact>
    Public Sub DescifrarDatosDanadosDa203()
        Dim llave() As Byte = Nothing, iv() As Byte = Nothing, res As Long, fin As Boolean = True
        Dim cifrador As New CifradorSimetrico
        AddHandler cifrador.FinDescifrado, Sub(c, b, l, v, ok) fin = ok
        cifrador.GenerarLlave(llave, iv, res)
        ' Three bytes are not a multiple of the 8-byte block, so decryption fails; fin starts True
        ' so that False proves FinDescifrado still fired on failure.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() cifrador.Descifrar(New Byte() {1, 2, 3}, llave, iv, res))
        Assert.Contains("203: Error al descifrar el mensaje", ex.Message)
        Assert.Equal(203L, res)
        Assert.False(fin)
    End Sub

End Class

''' <summary>
''' A MensajeBase with no flags serializes as its body alone; setting Firmado or Cifrado adds a
''' header that the reader parses back.
''' </summary>
Public Class PruebasMensajeBase

    <Fact>
    Public Sub MensajeLibreEsSoloElCuerpo()
        Dim m As MensajeBase = Mensaje("hola")
        ' Mensaje sets Remitente and Destinatario, yet without flags the buffer holds only the
        ' bytes of "hola".
        Assert.Equal(Encoding.UTF8.GetBytes("hola"), m.BufferCompletoMensaje)
        ' Arbitrary bytes with no header load as a body with both flags False.
        Dim leido As New MensajeBase With {.BufferCompletoMensaje = Encoding.UTF8.GetBytes("un archivo cualquiera, sin encabezado")}
        Assert.Equal("un archivo cualquiera, sin encabezado", leido.CuerpoString)
        Assert.False(leido.Firmado Or leido.Cifrado)
    End Sub

    <Fact>
    Public Sub MensajeFirmadoYCifradoSeArmaYSeLee()
        Dim m As MensajeBase = Mensaje("cuerpo")
        m.Cifrado = True : m.Firmado = True : m.FirmaString = "firma"
        m.LlaveSimetrica = {1, 2, 3} : m.IV = {4, 5}
        ' With both flags set, addresses, body, signature, key and IV all round-trip through the
        ' buffer.
        Dim leido As New MensajeBase With {.BufferCompletoMensaje = m.BufferCompletoMensaje}
        Assert.Equal({"central", "sucursal", "cuerpo", "firma"}, {leido.Destinatario, leido.Remitente, leido.CuerpoString, leido.FirmaString})
        Assert.Equal(m.LlaveSimetrica, leido.LlaveSimetrica)
        Assert.Equal(m.IV, leido.IV)
        Assert.True(leido.Cifrado And leido.Firmado)
    End Sub

    <Fact>
    Public Sub SinFirmaNoSeEscribeLaLongitudDeLaFirma()
        Dim m As MensajeBase = Mensaje("")
        m.Cifrado = True : m.Cuerpo = Nothing : m.Remitente = Nothing : m.Destinatario = Nothing
        ' The expected length fixes the header layout when there is no signature; any change to
        ' the fields written makes this number change.
        Assert.Equal(45, m.BufferCompletoMensaje.Length)
    End Sub

    <Fact>
    Public Sub CuerpoVacioDa601()
        ' Reading CuerpoString from a message with no body throws with code 601.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New MensajeBase().CuerpoString)
        Assert.Contains("601: Error al obtener el cuerpo", ex.Message)
    End Sub

    <Fact>
    Public Sub ClonCopiaSinCompartirYEliminarFirmaLaQuita()
        Dim m As MensajeBase = Mensaje("cuerpo")
        m.Firmado = True : m.Firma = {9, 9} : m.Cifrado = True : m.Usuario = "usuario"
        Dim res As Long = -1
        Dim copia As IMensajeBase = m.Clon(res)
        ' Clon copies the body array, so writing into the copy leaves the original readable as
        ' "cuerpo"; Usuario is not carried over.
        copia.Cuerpo(0) = 0
        Assert.Equal("cuerpo", m.CuerpoString)
        Assert.Equal(m.Firma, copia.Firma)
        Assert.Null(copia.Usuario)
        Assert.True(copia.EliminarFirma(res))
        Assert.Equal(0L, res)
        ' After EliminarFirma the reparsed copy is still encrypted but has no flag and no
        ' signature, while the original keeps {9, 9}.
        Dim leido As New MensajeBase With {.BufferCompletoMensaje = copia.BufferCompletoMensaje}
        Assert.True(leido.Cifrado)
        Assert.False(leido.Firmado)
        Assert.Null(leido.Firma)
        Assert.Equal({9, 9}, m.Firma)
    End Sub

End Class

Public Class PruebasPMensajeBase

    <Fact>
    Public Sub GuardaYCargaUnMensajeArmado()
        Dim res As Long = -1
        Dim p As New PMensajeBase(Archivo("pmensaje.bin"))
        ' Raw bytes load as a bare body; setting Firmado and Firma makes GuardaArchivo write a
        ' header that a fresh instance's CargaArchivo parses back.
        p.CargaArchivoBinary(Encoding.UTF8.GetBytes("texto"), res)
        p.MensajeBase.Firmado = True
        p.MensajeBase.Firma = {7}
        Assert.True(p.GuardaArchivo(res))
        Dim leido As New PMensajeBase(p.RutaArchivo)
        Assert.True(leido.CargaArchivo(res))
        Assert.Equal(0L, res)
        Assert.Equal({7}, leido.MensajeBase.Firma)
        Assert.Equal("texto", Encoding.UTF8.GetString(leido.MensajeBase.Cuerpo))
        ' GuardaArchivoByteArray overwrites the same path with the given array, ignoring the
        ' loaded message.
        Assert.True(leido.GuardaArchivoByteArray({1, 2}))
        Assert.Equal({1, 2}, File.ReadAllBytes(p.RutaArchivo))
    End Sub

    <Fact>
    Public Sub ArchivoInexistenteDa403ConSuRuta()
        Dim res As Long
        ' Archivo with no text deletes the file, so the load must fail with 403 and the path in
        ' the message.
        Dim ruta As String = Archivo("no-existe.bin")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New PMensajeBase(ruta).CargaArchivo(res))
        Assert.Contains("403: Error al cargar el mensaje del archivo " & ruta, ex.Message)
        Assert.Equal(403L, res)
    End Sub

End Class

Public Class PruebasCifradorAsimetrico

    ''' <summary>
    ''' Preparar runs for each test because DescifrarSinKeyPairDa105 deletes KeyPair from the
    ''' registry.
    ''' </summary>
    Public Sub New()
        Preparar()
    End Sub

    <Fact>
    Public Sub GenerarLlavePublicaNoLlevaLaPrivada()
        Dim res As Long = -1
        Dim llave As String = New CifradorAsimetrico().GenerarLlavePublica(res)
        Assert.Contains("<Modulus>", llave)
        ' The XML carries the modulus but no D element, the RSA private exponent.
        Assert.DoesNotContain("<D>", llave)
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub CifraConLaLlavePublicaYDescifraConElContenedorDeLaSucursal()
        Dim res As Long = -1
        Dim c As New CifradorAsimetrico
        Dim cifrado() As Byte = c.Cifrar({1, 2, 3}, LlavePublicaSucursal(), res, 1)
        Assert.Equal({1, 2, 3}, c.Descifrar(cifrado, "", res, 1))
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub LlaveDelCertificadoCentralSeDescifraConKeyPair()
        Dim res As Long = -1
        Dim c As New CifradorAsimetrico
        Dim llave As String = c.CargarLlavePublicaContenedor("central", res)
        Assert.Equal(0L, res)
        ' Data encrypted with the central certificate's public key comes back through Descifrar
        ' with selector 0.
        Assert.Equal({5, 6}, c.Descifrar(c.Cifrar({5, 6}, llave, res, 0), "", res, 0))
    End Sub

    <Fact>
    Public Sub DescifrarSinKeyPairDa105()
        Dim res As Long
        Dim c As New CifradorAsimetrico
        ' Removing KeyPair makes Descifrar with 0 fail with 105 in both message and res.
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\IDCertificateStorage", True).DeleteValue("KeyPair")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() c.Descifrar({1}, "", res, 0))
        Assert.Contains("105: Error al descifrar", ex.Message)
        Assert.Equal(105L, res)
    End Sub

    <Fact>
    Public Sub FirmaDeLaSucursalSeVerificaConSuLlavePublica()
        Dim res As Long = -1
        Dim c As New CifradorAsimetrico
        Dim m As MensajeBase = Mensaje("firmado")
        m.Firma = c.FirmarDatos(m.Cuerpo, "sucursal", res, 1)
        ' The signature over the body is checked against the public key exported from the branch
        ' container.
        Assert.True(c.VerificarDatosFirmados(m, Nothing, LlavePublicaSucursal(), res))
        Assert.Equal(0L, res)
    End Sub

End Class
