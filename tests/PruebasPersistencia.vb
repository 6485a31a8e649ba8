Imports System.Data.Odbc

''' <summary>
''' These tests run CoreCifrado against the database in CS; rows persist between runs, so each test
''' uses its own "pruebas-" names and clears them first.
''' </summary>
Public Class PruebasPersistencia

    Private ReadOnly mobjCore As New CoreCifrado With {.ObjPersistencia = New Persistencia With {.CS = CS}}

    Public Sub New()
        Preparar()
    End Sub

    Private Function Destinatarios() As List(Of String)
        Dim res As Long = -1
        Dim ds As DataSet = mobjCore.CargarDestinatarios(res)
        Assert.Equal(0L, res)
        ' The first column of each returned row is taken as the recipient name.
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
    End Function

    Private Sub Alta(ByVal nombre As String, ByVal llave As String)
        Dim res As Long = -1
        ' Removing the name first keeps a row left by an earlier run from making the insert fail;
        ' the removal's result is not checked.
        mobjCore.BajaDestinatario(nombre, res)
        mobjCore.AltaDestinatario(nombre, llave, res, CS)
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub AltaCambioYBajaDeUnDestinatario()
        Dim res As Long = -1
        Alta("pruebas-ana", "llave-1")
        Assert.Contains("pruebas-ana", Destinatarios())
        mobjCore.CambioDestinatario("pruebas-ana", "llave-2", res, CS)
        ' The lookup must return the changed key, not the one given at creation.
        Assert.Equal("llave-2", mobjCore.ObjPersistencia.ObtenerLlavePublica("pruebas-ana", res, CS))
        mobjCore.BajaDestinatario("pruebas-ana", res)
        Assert.DoesNotContain("pruebas-ana", Destinatarios())
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub AltaRepetidaDa802ConLaCausa703()
        Dim res As Long
        Alta("pruebas-repetido", "llave")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() mobjCore.AltaDestinatario("pruebas-repetido", "otra", res, CS))
        Assert.Contains("802: Error al dar de alta el destinatario pruebas-repetido.", ex.Message)
        Assert.Contains("703: Error al dar de alta el destinatario pruebas-repetido.", ex.Message)
        ' A repeated Alta fails with 802 in res, and its message also carries the 703 raised by
        ' the persistence layer.
        Assert.Equal(802L, res)
    End Sub

    <Fact>
    Public Sub GenerarLlavesRegistraLaLlavePublicaDelContenedor()
        Dim res As Long = -1
        Alta("CriptoIDPruebasGeneradas", "vieja")
        ' The stored key is the container's RSA XML; the returned text ends with it and holds no
        ' private exponent.
        Dim resultado As String = New CifradorAsimetrico().GenerarLlaves("CriptoIDPruebasGeneradas", res, CS)
        Dim llave As String = mobjCore.ObjPersistencia.ObtenerLlavePublica("CriptoIDPruebasGeneradas", res, CS)
        Assert.StartsWith("<RSAKeyValue>", llave)
        Assert.EndsWith("Llave Pública :   " & llave, resultado)
        Assert.DoesNotContain("<D>", resultado)
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub CargarCertificadosDevuelveLosDelUsuario()
        ' Deleting before inserting leaves exactly one row for the user, which Single below
        ' requires.
        Using cn As New OdbcConnection(CS), cmd As New OdbcCommand("DELETE FROM certificados WHERE usrid = ?; INSERT INTO certificados (usrid, certificado) VALUES (?, ?)", cn)
            cmd.Parameters.AddWithValue("a", "pruebas-usr")
            cmd.Parameters.AddWithValue("b", "pruebas-usr")
            cmd.Parameters.AddWithValue("c", "certificado-1")
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim res As Long = -1
        Dim ds As DataSet = mobjCore.CargarCertificados(res, "pruebas-usr")
        Assert.Equal("certificado-1", ds.Tables(0).Rows.Cast(Of DataRow).Single()(0))
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub LlavePublicaDelUsuarioDelMensaje()
        Dim res As Long = -1
        Alta("pruebas-usuario", "llave-usuario")
        Dim m As MensajeBase = Mensaje("x")
        m.Usuario = "pruebas-usuario"
        Dim cifrador As New CifradorMensaje With {.ObjPersistencia = mobjCore.ObjPersistencia}
        Dim descifrador As New DescifradorMensaje With {.ObjPersistencia = mobjCore.ObjPersistencia}
        ' Both lookups go by the message's Usuario: Destinatario and Remitente are "central" and
        ' "sucursal", yet the expected key is that of "pruebas-usuario".
        Assert.Equal("llave-usuario", cifrador.ObtenerLlavePublicaDestinatario(m, res, CS))
        Assert.Equal("llave-usuario", descifrador.ObtenerLlavePublicaRemitente(m, res, CS))
        Assert.Equal(0L, res)
    End Sub

    <Fact>
    Public Sub UsuarioDesconocidoDa303ConLaCausa701()
        Dim res As Long
        Dim m As MensajeBase = Mensaje("x")
        m.Usuario = "pruebas-nadie"
        Dim cifrador As New CifradorMensaje With {.ObjPersistencia = mobjCore.ObjPersistencia}
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() cifrador.ObtenerLlavePublicaDestinatario(m, res, CS))
        Assert.Contains("303: Error al obtener la llave pública del destinatario.", ex.Message)
        Assert.Contains("701: Error al obtener la llave pública del destinatario pruebas-nadie.", ex.Message)
        ' An unknown user fails with 303, which wraps the persistence layer's 701 naming the user.
        Assert.Equal(303L, res)
    End Sub

End Class
