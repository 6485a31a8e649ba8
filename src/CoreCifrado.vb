''' <summary>
''' Gives recipient and certificate data operations one error-handling pattern. Each method first
''' zeroes the ByRef result code, then delegates to a persistence object. On any exception it sets
''' its own code and throws the exception that Excepciones.ConstruyeExcepcion builds from the module
''' name, the method name and, for recipient changes, the recipient name. The codes are the base 800
''' plus an offset, from 801 to 805. Loads and removals go through the assignable ObjPersistencia,
''' while additions and changes go through a Persistencia that each instance creates for itself.
''' </summary>
Public Class CoreCifrado
	Private Const mstrModName As String = "CoreCifrado"
	Private Const glng_ERR_BASE As Long = 800
	Public Const glng_ERR_CARGANDO_DESTINATARIOS As Long = glng_ERR_BASE + 1
	Public Const glng_ERR_ALTA_DESTINATARIO As Long = glng_ERR_BASE + 2
	Public Const glng_ERR_BAJA_DESTINATARIO As Long = glng_ERR_BASE + 3
	Public Const glng_ERR_CAMBIO_DESTINATARIO As Long = glng_ERR_BASE + 4
	Public Const glng_ERR_CARGANDO_CERTIFICADOS As Long = glng_ERR_BASE + 5

    ''' <summary>
    ''' Stays Nothing until a caller assigns ObjPersistencia, so a call through it before then
    ''' raises NullReferenceException, which the Catch blocks turn into the method's error code.
    ''' </summary>
    Private mobjPersistencia As IPersistencia
    ''' <summary>
    ''' Created with the object and never replaced; AltaDestinatario and CambioDestinatario use it,
    ''' so whatever is assigned through ObjPersistencia has no effect on them.
    ''' </summary>
    Private mobjPersistenciaPropia As New Persistencia
    Public Property ObjPersistencia() As IPersistencia
        Get
            Return mobjPersistencia
        End Get
        Set(ByVal Value As IPersistencia)
            mobjPersistencia = Value
        End Set
    End Property

    Public Function CargarDestinatarios(ByRef plngRes As Long) As DataSet
        Try
            plngRes = 0
            Return ObjPersistencia.ObtenerDestinatarios(plngRes)
        Catch ex As Exception
            plngRes = glng_ERR_CARGANDO_DESTINATARIOS
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "CargarDestinatarios()", ex, glng_ERR_CARGANDO_DESTINATARIOS)
        End Try
    End Function
    Public Function CargarCertificados(ByRef plngRes As Long, ByVal UsrID As String) As DataSet
        Try
            plngRes = 0
            Return ObjPersistencia.ObtenerCertificados(plngRes, UsrID)
        Catch ex As Exception
            plngRes = glng_ERR_CARGANDO_CERTIFICADOS
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "CargarCertificados()", ex, glng_ERR_CARGANDO_CERTIFICADOS)
        End Try
    End Function
    Public Sub AltaDestinatario(ByVal pstrNbDestinatario As String, ByVal pstrLlavePub As String, ByRef plngResult As Long, ByVal txtCS As String)
        Try
            plngResult = 0
            mobjPersistenciaPropia.AltaDestinatario(pstrNbDestinatario, pstrLlavePub, plngResult, txtCS)
        Catch ex As Exception
            plngResult = glng_ERR_ALTA_DESTINATARIO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "AltaDestinatario()", ex, glng_ERR_ALTA_DESTINATARIO, pstrNbDestinatario)
        End Try
    End Sub

    Public Sub BajaDestinatario(ByVal pstrNbDestinatario As String, ByRef plngResult As Long)
        Try
            plngResult = 0
            ObjPersistencia.BajaDestinatario(pstrNbDestinatario, plngResult)
        Catch ex As Exception
            plngResult = glng_ERR_BAJA_DESTINATARIO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "BajaDestinatario()", ex, glng_ERR_BAJA_DESTINATARIO, pstrNbDestinatario)
        End Try
    End Sub

    Public Sub CambioDestinatario(ByVal pstrNbDestinatario As String, ByVal pstrLlavePub As String, ByRef plngResult As Long, ByVal txtCS As String)
        Try
            plngResult = 0
            mobjPersistenciaPropia.CambioDestinatario(pstrNbDestinatario, pstrLlavePub, plngResult, txtCS)
        Catch ex As Exception
            plngResult = glng_ERR_CAMBIO_DESTINATARIO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "CambioDestinatario()", ex, glng_ERR_CAMBIO_DESTINATARIO, pstrNbDestinatario)
        End Try
    End Sub

End Class
