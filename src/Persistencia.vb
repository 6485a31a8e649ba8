' Looks up and maintains recipients' public keys and certificates by running named stored
' procedures through SqlHelper, using the connection string kept in mstrCS. mstrCS is set by the
' CS property and is overwritten by AltaDestinatario and CambioDestinatario, so every query uses
' whichever value was stored last and needs one of those to have run first. Each method zeroes its
' ByRef result code first. On failure it stores a class-specific code and throws an exception
' built by Excepciones.ConstruyeExcepcion, whose text is the resource string keyed by that number.
Option Explicit On 
Option Strict On

Imports System.Data
Imports System.Data.SqlClient

Public Class Persistencia
    Implements IPersistencia

    Private Const mstrModName As String = "Persistencia"


    '******************************************************************
    'Numeración base de los errores
    '******************************************************************
    Private Const glng_ERR_BASE As Long = 700

    '******************************************************************
    'Numeración de los errores para esta clase
    '******************************************************************
    Private Const glng_ERR_OBTENIENDO_LLAVE_PUBLICA As Long = &H1 + glng_ERR_BASE
    ''' <summary>
    ''' Each code is its hex offset plus the base 700, so this one is 702 and the list runs from 701
    ''' to 706; the same number is the resource key ConstruyeExcepcion reads the message from.
    ''' </summary>
    Private Const glng_ERR_OBTENIENDO_DESTINATARIOS As Long = &H2 + glng_ERR_BASE
    Private Const glng_ERR_ALTA_DESTINATARIO As Long = &H3 + glng_ERR_BASE
    Private Const glng_ERR_BAJA_DESTINATARIO As Long = &H4 + glng_ERR_BASE
    Private Const glng_ERR_CAMBIO_DESTINATARIO As Long = &H5 + glng_ERR_BASE
    Private Const glng_ERR_OBTENIENDO_CERTIFICADOS As Long = &H6 + glng_ERR_BASE

    '******************************************************************
    'Nombres de los parámetros para los métodos y propiedades de esta clase
    '******************************************************************
    Private Const CRIPID_SP_ObtenerLlavePublica As String = "CRIPID_SP_ObtenerLlavePublica"
    ''' <summary>
    ''' Stored procedure names handed to SqlHelper; each constant's value equals its own name.
    ''' </summary>
    Private Const CRIPID_SP_ObtenerDestinatarios As String = "CRIPID_SP_ObtenerDestinatarios"
    Private Const CRIPID_SP_ObtenerCertificado As String = "CRIPID_SP_ObtenerCertificado"
    Private Const CRIPID_SP_AltaDestinatario As String = "CRIPID_SP_AltaDestinatario"
    Private Const CRIPID_SP_BajaDestinatario As String = "CRIPID_SP_BajaDestinatario"
    Private Const CRIPID_SP_CambioDestinatario As String = "CRIPID_SP_CambioDestinatario"

    '******************************************************************
    'Variables locales para las propiedades
    '******************************************************************
    'Cadena de concexión
    Private mstrCS As String

    '******************************************************************
    'Implementación de los métodos y propiedades
    '******************************************************************
    Public Property CS() As String Implements IPersistencia.CS
        Get
            CS = mstrCS
        End Get
        Set(ByVal Value As String)
            ' Setting this changes the connection for every later call on the instance until Alta
            ' or Cambio replaces it again.
            mstrCS = Value
        End Set
    End Property

    Public Function ObtenerLlavePublica(ByVal pstrNombreDestinatario As String, ByRef plngResult As Long, ByVal lsCS As String) As String _
    Implements IPersistencia.ObtenerLlavePublica

        Dim rstDatos As DataSet

        ' Returns the first column of the first row of the first table. If the procedure yields no
        ' row, the indexing throws, so the caller gets code 701 instead of an empty key.
        Try
            'Inicializa RESULT
            plngResult = 0
            'Muestra la llave pública a partir de su nombre
            rstDatos = SqlHelper.ExecuteDataset(mstrCS, CRIPID_SP_ObtenerLlavePublica, pstrNombreDestinatario)
            'Regresa la llave pública obtenida
            Return CType(rstDatos.Tables(0).Rows(0).Item(0), String)

        Catch ex As Exception
            plngResult = glng_ERR_OBTENIENDO_LLAVE_PUBLICA
            ' The recipient name goes into the ParamArray and is used as a String.Format argument
            ' for resource text 701.
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "ObtenerLlavePublica()", ex, _
                                     glng_ERR_OBTENIENDO_LLAVE_PUBLICA, _
                                     pstrNombreDestinatario)
        End Try

    End Function

    Public Function ObtenerDestinatarios(ByRef plngResult As Long) As DataSet _
    Implements IPersistencia.ObtenerDestinatarios
        ' Runs the procedure with no parameters and returns its DataSet unchanged; an empty result
        ' comes back as-is, not as an error.
        Try
            'Inicializa RESULT
            plngResult = 0
            'Muestra los nombres de todos los destinatarios existentes
            Return SqlHelper.ExecuteDataset(mstrCS, CRIPID_SP_ObtenerDestinatarios)

        Catch ex As Exception
            plngResult = glng_ERR_OBTENIENDO_DESTINATARIOS
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "ObtenerDestinatarios()", ex, _
                                     glng_ERR_OBTENIENDO_DESTINATARIOS)
        End Try

    End Function

    Public Function ObtenerCertificados(ByRef plngResult As Long, ByVal Usrid As String) As DataSet _
    Implements IPersistencia.ObtenerCertificados
        ' Usrid is the procedure's only parameter. Unlike the recipient name in the other methods,
        ' it is not passed to the error message.
        Try
            'Inicializa RESULT
            plngResult = 0
            'Muestra los certificados del usuario
            Return SqlHelper.ExecuteDataset(mstrCS, CRIPID_SP_ObtenerCertificado, Usrid)

        Catch ex As Exception
            plngResult = glng_ERR_OBTENIENDO_CERTIFICADOS
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "ObtenerCertificados()", ex, _
                                     glng_ERR_OBTENIENDO_CERTIFICADOS)
        End Try

    End Function

    Public Sub AltaDestinatario(ByVal pstrNbDestinatario As String, ByVal pstrLlavePublica As String, ByRef plngResult As Long, ByVal txtCS As String)

        Try
            'Inicializa RESULT
            plngResult = 0
            ' Overwrites the stored connection string, so this value stays in effect for every
            ' later call on the instance, not only for this insert.
            mstrCS = txtCS
            'Alta de un nuevo destinatario
            SqlHelper.ExecuteNonQuery(mstrCS, CRIPID_SP_AltaDestinatario, pstrNbDestinatario, pstrLlavePublica)

        Catch ex As Exception
            ' plngResult is set before throwing, so a caller that catches the exception can still
            ' read 703 from its variable.
            plngResult = glng_ERR_ALTA_DESTINATARIO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "AltaDestinatario()", ex, _
                                     glng_ERR_ALTA_DESTINATARIO, _
                                     pstrNbDestinatario)
        End Try

    End Sub

    Public Sub BajaDestinatario(ByVal pstrNbDestinatario As String, ByRef plngResult As Long) _
    Implements IPersistencia.BajaDestinatario

        ' Uses mstrCS exactly as last set, because this method takes no connection string of its
        ' own; calling it first on a fresh instance leaves mstrCS empty.
        Try
            'Inicializa RESULT
            plngResult = 0
            'Baja de un destinatario
            SqlHelper.ExecuteNonQuery(mstrCS, CRIPID_SP_BajaDestinatario, pstrNbDestinatario)

        Catch ex As Exception
            plngResult = glng_ERR_BAJA_DESTINATARIO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "BajaDestinatario()", ex, _
                                     glng_ERR_BAJA_DESTINATARIO, _
                                     pstrNbDestinatario)
        End Try

    End Sub

    Public Sub CambioDestinatario(ByVal pstrNbDestinatario As String, ByVal pstrLlavePublica As String, ByRef plngResult As Long, ByVal txtCS As String)

        Try
            'Inicializa RESULT
            plngResult = 0
            ' Like AltaDestinatario, this replaces mstrCS for all later calls before running the
            ' update.
            mstrCS = txtCS

            'Cambio en los datos de un destinatario
            SqlHelper.ExecuteNonQuery(mstrCS, CRIPID_SP_CambioDestinatario, pstrNbDestinatario, pstrLlavePublica)

        Catch ex As Exception
            plngResult = glng_ERR_CAMBIO_DESTINATARIO
            ' Reports code 705 and passes the recipient name as the format argument.
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "CambioDestinatario()", ex, _
                                     glng_ERR_CAMBIO_DESTINATARIO, _
                                     pstrNbDestinatario)
        End Try

    End Sub

End Class
