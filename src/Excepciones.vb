Option Explicit On 
Option Strict On

Imports System.Resources
Imports System.Reflection

''' <summary>
''' Builds the text of the exceptions thrown by Persistencia and MensajeBase from a module name, a
''' procedure name, an error number and optional message parameters.
''' </summary>
Public Class Excepciones

    Private Const mstrModName As String = "Excepciones"

    Private Const mstrResFileRef As String = "CriptografiaID.CriptoIDRes"
    Private Const mstrTokenSep As String = "%%"

    ''' <summary>
    ''' Returns the new exception rather than throwing it, and callers throw it. pex appears only as
    ''' text in the message and is not set as InnerException. A number of 0 skips the resource
    ''' lookup.
    ''' </summary>
    Public Shared Function ConstruyeExcepcion(ByVal pstrModName As String, _
                                      ByVal pstrProcName As String, _
                                      ByVal pex As Exception, _
                                      ByVal plngNoExcepcion As Long, _
                                      ByVal ParamArray pParametros() As String) As Exception
        '*************************************************************
        'Crea un nuevo objeto de Exception cargándole la jerarquía
        'de información de errores recibidos
        '*************************************************************

        Try
            'Crea el nuevo objeto Exception
            If plngNoExcepcion <> 0 Then
                Return New Exception(pstrModName & "." & pstrProcName & ": " _
                                   & CargaDescripcionExcepcion(plngNoExcepcion, pParametros) & vbNewLine _
                                   & DevuelveStackExcepciones(pex))
            Else
                Return New Exception(pstrModName & "." & pstrProcName & ": " _
                                   & DevuelveStackExcepciones(pex))
            End If

        Catch ex As Exception
            Dim exError As Exception
            ' Any failure while building the message, such as a bad format string, replaces the
            ' exception the caller meant to report.
            exError = New Exception(ex.Message, ex)
            exError.Source = "Excepciones.ConstruyeExcepcion()"
            Throw exError
        End Try

    End Function

    ''' <summary>
    ''' Appends each inner exception recursively. Exception.ToString already includes the inner
    ''' exception's text, so each inner exception appears again in its own section. A Nothing
    ''' argument gives an empty text.
    ''' </summary>
    Public Shared Function DevuelveStackExcepciones(ByVal exExcepcion As Exception) As String
        '***********************************************************************
        'Encapsula información de todos los errores
        '***********************************************************************
        Dim strError As String

        Try
            If exExcepcion Is Nothing Then Return ""
            strError = exExcepcion.ToString
            If exExcepcion.InnerException IsNot Nothing Then
                strError &= vbNewLine & DevuelveStackExcepciones(exExcepcion.InnerException)
            End If
            Return strError

        Catch ex As Exception
            Dim exError As Exception
            exError = New Exception(ex.Message, ex)
            exError.Source = "ExcepcionesDevuelveStackExcepciones()"
            Throw exError
        End Try

    End Function
    ''' <summary>
    ''' The resource key is the error number as decimal text: 701 looks up "701" in
    ''' CriptografiaID.CriptoIDRes of this assembly, and the result starts with "701: ". A missing
    ''' key gives just "701: ", because GetString returns Nothing.
    ''' </summary>
    Public Shared Function CargaDescripcionExcepcion(ByVal plngNoExcepcion As Long, ByVal ParamArray pParametros() As String) As String
        '*********************************************************************
        'Lee la descripción de un recurso de cadena de texto desde el archivo
        'de recursos según el número de error recibido.
        '*********************************************************************

        Try
            '*****************************************************************
            'Escapes de controles y tabuladores NO son soportados en el archivo
            'de recursos, así que en el punto en el que se requiera un CR o TAB
            'debe escribirse el correspondiente token predefinido (ver los
            'respectivos valores constantes
            '*****************************************************************
            Dim objManager As ResourceManager
            Dim strError As String

            'Por ahora los mensajes sólo son traducidos al español
            objManager = New ResourceManager(mstrResFileRef, System.Reflection.Assembly.GetExecutingAssembly)

            'Carga la descripción del error
            strError = plngNoExcepcion.ToString & ": " & objManager.GetString(plngNoExcepcion.ToString)

            ' {0}, {1} and so on in the description are filled from pParametros in order, such as
            ' the recipient name for 701. A placeholder with no matching parameter throws
            ' FormatException.
            Return String.Format(strError, pParametros)

        Catch ex As Exception
            ' Debug.WriteLine runs only in debug builds.
            System.Diagnostics.Debug.WriteLine(ex.Message)
            Dim exError As Exception
            exError = New Exception(ex.Message, ex)
            exError.Source = "ExcepcionesCargaDescripcionExcepcion()"
            Throw exError
        End Try

    End Function
End Class
