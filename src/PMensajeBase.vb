Option Explicit On
Option Strict On

Imports System.IO

''' <summary>
''' Moves one message between a file (or a byte array) and a MensajeBase. The file holds exactly
''' what BufferCompletoMensaje gives, so a packed message and a raw body both load back as they were.
''' </summary>
Public Class PMensajeBase
    Implements IPMensajeBase

    Private Const mstrModName As String = "PMensajeBase"

    '******************************************************************
    'Numeración base de los errores
    '******************************************************************
    Private Const glng_ERR_BASE As Long = 400

    '******************************************************************
    'Numeración de los errores para esta clase
    '******************************************************************
    Public Const glng_ERR_GUARDANDO_ARCHIVO As Long = &H1 + glng_ERR_BASE
    Public Const glng_ERR_GUARDANDO_ARREGLO As Long = &H2 + glng_ERR_BASE
    Public Const glng_ERR_CARGANDO_ARCHIVO As Long = &H3 + glng_ERR_BASE
    Public Const glng_ERR_CARGANDO_ARREGLO As Long = &H4 + glng_ERR_BASE

    '******************************************************************
    'Variables locales para las properties
    '******************************************************************
    Private mobjMensajeBase As IMensajeBase = New MensajeBase
    Private mstrRutaArchivo As String

    Public Sub New(ByVal pstrRutaArchivo As String)
        mstrRutaArchivo = pstrRutaArchivo
    End Sub

    Public Property MensajeBase() As IMensajeBase Implements IPMensajeBase.MensajeBase
        Get
            MensajeBase = mobjMensajeBase
        End Get
        Set(ByVal Value As IMensajeBase)
            mobjMensajeBase = Value
        End Set
    End Property

    Public Property RutaArchivo() As String Implements IPMensajeBase.RutaArchivo
        Get
            RutaArchivo = mstrRutaArchivo
        End Get
        Set(ByVal Value As String)
            mstrRutaArchivo = Value
        End Set
    End Property

    Public Function GuardaArchivo(ByRef plngResult As Long) As Boolean Implements IPMensajeBase.GuardaArchivo
        Try
            'Inicializa RESULT
            plngResult = 0
            'Escribe el mensaje completo en el archivo
            File.WriteAllBytes(mstrRutaArchivo, mobjMensajeBase.BufferCompletoMensaje)
            Return True

        Catch ex As Exception
            plngResult = glng_ERR_GUARDANDO_ARCHIVO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "GuardaArchivo()", ex, _
                                     glng_ERR_GUARDANDO_ARCHIVO, mstrRutaArchivo)
        End Try
    End Function

    ''' <summary>
    ''' Writes the array it is given, not the message, to RutaArchivo.
    ''' </summary>
    Public Function GuardaArchivoByteArray(ByRef pabArreglo As Byte()) As Boolean Implements IPMensajeBase.GuardaArchivoByteArray
        Try
            File.WriteAllBytes(mstrRutaArchivo, pabArreglo)
            Return True

        Catch ex As Exception
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "GuardaArchivoByteArray()", ex, _
                                     glng_ERR_GUARDANDO_ARREGLO, mstrRutaArchivo)
        End Try
    End Function

    Public Function CargaArchivo(ByRef plngResult As Long) As Boolean Implements IPMensajeBase.CargaArchivo
        Try
            'Inicializa RESULT
            plngResult = 0
            'El mensaje distingue por sí mismo un mensaje armado de un cuerpo libre
            mobjMensajeBase.BufferCompletoMensaje = File.ReadAllBytes(mstrRutaArchivo)
            Return True

        Catch ex As Exception
            plngResult = glng_ERR_CARGANDO_ARCHIVO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "CargaArchivo()", ex, _
                                     glng_ERR_CARGANDO_ARCHIVO, mstrRutaArchivo)
        End Try
    End Function

    Public Function CargaArchivoBinary(ByRef lsArreglo As Byte(), ByRef plngResult As Long) As Boolean Implements IPMensajeBase.CargaArchivoBinary
        Try
            'Inicializa RESULT
            plngResult = 0
            mobjMensajeBase.BufferCompletoMensaje = lsArreglo
            Return True

        Catch ex As Exception
            plngResult = glng_ERR_CARGANDO_ARREGLO
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "CargaArchivoBinary()", ex, _
                                     glng_ERR_CARGANDO_ARREGLO)
        End Try
    End Function

End Class
