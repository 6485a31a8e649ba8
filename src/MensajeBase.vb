Option Explicit On 
Option Strict On

Imports System.IO
Imports System.Text

''' <summary>
''' Holds one message's fields and packs them into, or reads them from, a single byte buffer through
''' BufferCompletoMensaje. Usuario and LlavePublicaDestinatario live only in the object and are
''' never packed.
''' </summary>
Public Class MensajeBase
    Implements IMensajeBase

    Private Const mstrModName As String = "MensajeBase"

    '******************************************************************
    'Numeración base de los errores
    '******************************************************************
    Private Const glng_ERR_BASE As Long = 600

    '******************************************************************
    'Numeración de los errores para esta clase
    '******************************************************************
    Public Const glng_ERR_OBTENIENDO_CUERPO_STRING As Long = &H1 + glng_ERR_BASE
    ''' <summary>
    ''' Error numbers run from 601 to 608 and each is a resource key in Excepciones. Only Clon and
    ''' EliminarFirma set plngResult; property failures only throw.
    ''' </summary>
    Public Const glng_ERR_ASIGNANDO_CUERPO_STRING As Long = &H2 + glng_ERR_BASE
    Public Const glng_ERR_OBTENIENDO_FIRMA_STRING As Long = &H3 + glng_ERR_BASE
    Public Const glng_ERR_ASIGNANDO_FIRMA_STRING As Long = &H4 + glng_ERR_BASE
    Public Const glng_ERR_OBTENIENDO_BUFFER_COMPLETO As Long = &H5 + glng_ERR_BASE
    Public Const glng_ERR_COMPONIENDO_OBJETO_DESDE_BUFFER As Long = &H6 + glng_ERR_BASE
    Public Const glng_ERR_BORRANDO_FIRMA As Long = &H7 + glng_ERR_BASE
    Public Const glng_ERR_CLONANDO_MENSAJE_BASE As Long = &H8 + glng_ERR_BASE

    '******************************************************************
    'Variables locales
    '******************************************************************
    Private Const mstr_ID_MENSAJE As String = "I&D Message Package"

    '******************************************************************
    'Variables locales para las properties
    '******************************************************************
    Private mstrDestinatario As String
    Private mstrUsuario As String
    Private mstrRemitente As String
    Private mblnCifrado As Boolean
    Private mblnFirmado As Boolean
    Private mabLlaveSimetrica() As Byte
    Private mabIV() As Byte
    Private mabCuerpo() As Byte
    Private mabFirma() As Byte
    Private mstrLlavePublicaDestinatario As String

    '******************************************************************************
    'Properties implementation
    '******************************************************************************
    Public ReadOnly Property IDMensaje() As String Implements IMensajeBase.IDMensaje
        '**********************************************************************
        'Lee y regresa la cadena de identificación del mensaje
        '**********************************************************************
        Get
            ' This marker heads every packed buffer, and the setter compares it to recognize one.
            ' Changing its text makes buffers packed earlier read back as plain bodies.
            Return mstr_ID_MENSAJE
        End Get
    End Property

    ''' <summary>
    ''' Copies every field except Usuario, which stays Nothing in the copy. Byte arrays are copied
    ''' into new arrays, so changing the clone's key, IV, body or signature leaves this message
    ''' untouched.
    ''' </summary>
    Public Function Clon(ByRef plngResult As Long) As IMensajeBase Implements IMensajeBase.Clon
        '*********************************************************************
        'Crea una copia del mensaje
        '*********************************************************************
        Dim oMensaje As MensajeBase

        Try
            'Inicializa RESULT
            plngResult = 0
            'Crea un nuevo objeto de la clase
            oMensaje = New MensajeBase
            'Asigna las propiedades escalares
            With oMensaje
                .Destinatario = Destinatario
                .Remitente = Remitente
                .Cifrado = Cifrado
                .Firmado = Firmado
                .LlavePublicaDestinatario = LlavePublicaDestinatario
                'Asigna las propiedades de arreglos de bytes
                'La llave simétrica
                If mabLlaveSimetrica IsNot Nothing Then
                    ' A zero-length array is not copied and the new object's field stays Nothing,
                    ' so an empty array becomes Nothing in the copy.
                    If LongLlaveSimetrica > 0 Then
                        ReDim .LlaveSimetrica(LongLlaveSimetrica - 1)
                        mabLlaveSimetrica.CopyTo(.LlaveSimetrica, 0)
                    End If
                Else
                    .LlaveSimetrica = Nothing
                End If
                'El vector de inicialización
                If mabIV IsNot Nothing Then
                    If LongIV > 0 Then
                        ReDim .IV(LongIV - 1)
                        mabIV.CopyTo(.IV, 0)
                    End If
                Else
                    .IV = Nothing
                End If

                'El cuerpo
                If mabCuerpo IsNot Nothing Then
                    If LongCuerpo > 0 Then
                        ReDim .Cuerpo(LongCuerpo - 1)
                        mabCuerpo.CopyTo(.Cuerpo, 0)
                    End If
                Else
                    .Cuerpo = Nothing
                End If
                'La firma
                If mabFirma IsNot Nothing Then
                    If LongFirma > 0 Then
                        ReDim .Firma(LongFirma - 1)
                        mabFirma.CopyTo(.Firma, 0)
                    End If
                Else
                    .Firma = Nothing
                End If
            End With

            Return oMensaje

        Catch ex As Exception
            plngResult = glng_ERR_CLONANDO_MENSAJE_BASE
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "Clon()", ex, _
                                     glng_ERR_CLONANDO_MENSAJE_BASE)
        End Try

    End Function

    Public Property Destinatario() As String Implements IMensajeBase.Destinatario
        Get
            Destinatario = mstrDestinatario
        End Get
        Set(ByVal Value As String)
            mstrDestinatario = Value
        End Set
    End Property

    Public Property Usuario() As String Implements IMensajeBase.Usuario
        Get
            Usuario = mstrUsuario
        End Get
        Set(ByVal Value As String)
            mstrUsuario = Value
        End Set
    End Property
    Public Property LlavePublicaDestinatario() As String Implements IMensajeBase.LlavePublicaDestinatario
        Get
            LlavePublicaDestinatario = mstrLlavePublicaDestinatario
        End Get
        Set(ByVal Value As String)
            mstrLlavePublicaDestinatario = Value
        End Set
    End Property
    Public Property Remitente() As String Implements IMensajeBase.Remitente
        Get
            Remitente = mstrRemitente
        End Get
        Set(ByVal Value As String)
            mstrRemitente = Value
        End Set
    End Property

    Public Property Cifrado() As Boolean Implements IMensajeBase.Cifrado
        Get
            Cifrado = mblnCifrado
        End Get
        Set(ByVal Value As Boolean)
            mblnCifrado = Value
        End Set
    End Property

    Public Property Firmado() As Boolean Implements IMensajeBase.Firmado
        Get
            Firmado = mblnFirmado
        End Get
        Set(ByVal Value As Boolean)
            mblnFirmado = Value
        End Set
    End Property
    Public Property LlaveSimetrica() As Byte() Implements IMensajeBase.LlaveSimetrica
        Get
            LlaveSimetrica = mabLlaveSimetrica
        End Get
        Set(ByVal Value() As Byte)
            mabLlaveSimetrica = Value
        End Set
    End Property
    Public Property IV() As Byte() Implements IMensajeBase.IV
        Get
            IV = mabIV
        End Get
        Set(ByVal Value() As Byte)
            mabIV = Value
        End Set
    End Property
    Public Property Cuerpo() As Byte() Implements IMensajeBase.Cuerpo
        Get
            Cuerpo = mabCuerpo
        End Get
        Set(ByVal Value() As Byte)
            mabCuerpo = Value
        End Set
    End Property
    Public Property CuerpoString() As String
        Get
            '*************************************************************************
            'Obtiene el cuerpo del mensaje como cadena de caracteres
            '*************************************************************************
            Dim oEncoding As UTF8Encoding

            Try
                oEncoding = New UTF8Encoding

                ' A body of Nothing makes GetString throw, which is reported as error 601.
                Return oEncoding.GetString(mabCuerpo)

            Catch ex As Exception
                Throw Excepciones.ConstruyeExcepcion(mstrModName, "CuerpoString() [Get]", ex, _
                                         glng_ERR_OBTENIENDO_CUERPO_STRING)
            End Try

        End Get
        Set(ByVal Value As String)
            '*************************************************************************
            'Asigna el cuerpo del mensaje a partir de una cadena de caracteres
            '*************************************************************************
            Dim oEncoding As UTF8Encoding

            Try
                oEncoding = New UTF8Encoding

                ' Setting Nothing makes GetBytes throw, which is reported as error 602.
                mabCuerpo = oEncoding.GetBytes(Value)

            Catch ex As Exception
                Throw Excepciones.ConstruyeExcepcion(mstrModName, "CuerpoString() [Set]", ex, _
                                         glng_ERR_ASIGNANDO_CUERPO_STRING)
            End Try

        End Set
    End Property
    Public Property Firma() As Byte() Implements IMensajeBase.Firma
        Get
            Firma = mabFirma
        End Get
        Set(ByVal Value() As Byte)
            mabFirma = Value
        End Set
    End Property
    ''' <summary>
    ''' Treats the signature as UTF-8 text. Signature bytes that are not valid UTF-8 do not survive
    ''' a get followed by a set, so raw bytes belong in Firma.
    ''' </summary>
    Public Property FirmaString() As String
        Get
            '*************************************************************************
            'Obtiene la firma del mensaje como cadena de caracteres
            '*************************************************************************
            Dim oEncoding As UTF8Encoding

            Try
                oEncoding = New UTF8Encoding

                Return oEncoding.GetString(mabFirma)

            Catch ex As Exception
                Throw Excepciones.ConstruyeExcepcion(mstrModName, "FirmaString() [Get]", ex, _
                                         glng_ERR_OBTENIENDO_FIRMA_STRING)
            End Try

        End Get
        Set(ByVal Value As String)
            '*************************************************************************
            'Asigna la firma del mensaje a partir de una cadena de caracteres
            '*************************************************************************
            Dim oEncoding As UTF8Encoding

            Try
                oEncoding = New UTF8Encoding

                mabFirma = oEncoding.GetBytes(Value)

            Catch ex As Exception
                Throw Excepciones.ConstruyeExcepcion(mstrModName, "FirmaString() [Set]", ex, _
                                         glng_ERR_ASIGNANDO_FIRMA_STRING)
            End Try

        End Set
    End Property

    '******************************************************************************
    'Métodos de solo lectura
    '******************************************************************************
    Public ReadOnly Property LongIDMensaje() As Integer Implements IMensajeBase.LongIDMensaje
        Get
            '**********************************************************************
            'Calcula la longitud de mstr_ID_MENSAJE
            '**********************************************************************
            Dim oEncoding As UTF8Encoding

            oEncoding = New UTF8Encoding

            ' Byte count of the marker in UTF-8. The marker is plain ASCII, so this equals its
            ' character count, 19.
            Return oEncoding.GetBytes(mstr_ID_MENSAJE).Length

        End Get
    End Property

    ''' <summary>
    ''' Counts UTF-8 bytes, not characters: "José" is 4 characters but 5 bytes. This is the length
    ''' written before the name in the packed buffer, and Nothing counts as 0.
    ''' </summary>
    Public ReadOnly Property LongDestinatario() As Integer Implements IMensajeBase.LongDestinatario
        Get
            '**********************************************************************
            'Calcula la longitud de mstr_Destinatario
            '**********************************************************************
            Dim oEncoding As UTF8Encoding

            If mstrDestinatario IsNot Nothing Then
                oEncoding = New UTF8Encoding
                Return oEncoding.GetBytes(mstrDestinatario).Length
            Else
                Return 0
            End If

        End Get
    End Property
    Public ReadOnly Property LongRemitente() As Integer Implements IMensajeBase.LongRemitente
        Get
            '**********************************************************************
            'Calcula la longitud de mstr_Remitente
            '**********************************************************************
            Dim oEncoding As UTF8Encoding

            If mstrRemitente IsNot Nothing Then
                oEncoding = New UTF8Encoding
                Return oEncoding.GetBytes(mstrRemitente).Length
            Else
                Return 0
            End If

        End Get
    End Property
    Public ReadOnly Property LongLlaveSimetrica() As Integer Implements IMensajeBase.LongLlaveSimetrica
        Get
            '**********************************************************************
            'Calcula la longitud de mabLlaveSimetrica
            '**********************************************************************
            If mabLlaveSimetrica Is Nothing Then
                Return 0
            Else
                Return mabLlaveSimetrica.Length
            End If
        End Get
    End Property
    Public ReadOnly Property LongIV() As Integer Implements IMensajeBase.LongIV
        Get
            '**********************************************************************
            'Calcula la longitud de mabIV
            '**********************************************************************
            If mabIV Is Nothing Then
                Return 0
            Else
                Return mabIV.Length
            End If
        End Get
    End Property
    Public ReadOnly Property LongCuerpo() As Integer Implements IMensajeBase.LongCuerpo
        Get
            '**********************************************************************
            'Calcula la longitud de mabCuerpo
            '**********************************************************************
            If mabCuerpo Is Nothing Then
                Return 0
            Else
                Return mabCuerpo.Length
            End If
        End Get
    End Property
    Public ReadOnly Property LongFirma() As Integer Implements IMensajeBase.LongFirma
        Get
            '**********************************************************************
            'Calcula la longitud de mabFirma
            '**********************************************************************
            If mabFirma Is Nothing Then
                Return 0
            Else
                Return mabFirma.Length
            End If
        End Get
    End Property

    ''' <summary>
    ''' Packed layout when signed or encrypted, with every length a 4-byte Int32 from BinaryWriter.
    ''' It holds the marker length and marker, recipient length and bytes, sender length and bytes,
    ''' and the encrypted and signed flags as one byte each. Then come the length and bytes of the
    ''' key, the IV and the body, and last the signature length and bytes only when Firmado. With
    ''' all fields empty and unsigned that is 4+19+4+4+1+1+4+4+4 = 45 bytes.
    ''' </summary>
    Public Property BufferCompletoMensaje() As Byte() _
    Implements IMensajeBase.BufferCompletoMensaje
        Get
            '*****************************************************************
            'Toma el objeto en sus datos leídos de cualquier lado y los
            'arma en un solo buffer de bytes para ser enviado por el
            'subsistema de comunicaciones. Si es mensaje en formato libre
            '(ni cifrado ni firmado) sólo manda el cuerpo en bytes.
            '*****************************************************************

            Dim oStream As MemoryStream
            Dim oBW As BinaryWriter
            Dim oBR As BinaryReader
            Dim oEncoding As UTF8Encoding
            Dim abDatos() As Byte

            oStream = New MemoryStream
            oBW = New BinaryWriter(oStream)
            oBR = New BinaryReader(oStream)
            oEncoding = New UTF8Encoding

            Try
                ' With neither flag set only the raw body is written, with no marker or lengths,
                ' so the other fields are not carried. A body of Nothing makes Write throw, which
                ' is reported as error 605.
                If (Me.Firmado = False) And (Me.Cifrado = False) Then
                    'Mensaje en formato libre
                    'Escribe dentro del binary writer (al stream) el cuerpo del mensaje
                    oBW.Write(mabCuerpo)
                Else
                    'Mensaje firmado y/o cifrado (no habrá caso en que esté cifrado y no firmado)
                    '**************************************************
                    'Esto queda así a guisa de ejemplo:
                    'Cuerpo del mensaje (flag de cifrado indica actual contenido del cuerpo)
                    'Firma del mensaje
                    '**************************************************
                    'Escribe el IDMensaje
                    oBW.Write(Me.LongIDMensaje)            'Longitud de la cadena IDMensaje
                    ' The same UTF8Encoding as LongIDMensaje is used, so the length just written
                    ' matches these bytes.
                    oBW.Write(oEncoding.GetBytes(Me.IDMensaje))    'Propiamente la cadena
                    'Escribe las longitudes de las demás propiedades para leerlas fácilmente
                    oBW.Write(Me.LongDestinatario)
                    'Escribe las demás propiedades
                    If Me.LongDestinatario > 0 Then
                        oBW.Write(oEncoding.GetBytes(mstrDestinatario))
                    End If
                    oBW.Write(LongRemitente)
                    If LongRemitente > 0 Then
                        oBW.Write(oEncoding.GetBytes(mstrRemitente))
                    End If
                    ' The flag order must match the setter, which reads Cifrado before Firmado.
                    oBW.Write(mblnCifrado)
                    oBW.Write(mblnFirmado)
                    oBW.Write(LongLlaveSimetrica)
                    If LongLlaveSimetrica > 0 Then
                        oBW.Write(mabLlaveSimetrica)
                    End If
                    oBW.Write(LongIV)
                    If LongIV > 0 Then
                        oBW.Write(mabIV)
                    End If
                    oBW.Write(LongCuerpo)
                    If LongCuerpo > 0 Then
                        oBW.Write(mabCuerpo)
                    End If
                    'Sólo mete la firma si ésta existe
                    If Me.Firmado = True Then
                        ' The signature length field exists only when Firmado is True. The setter
                        ' checks the flag it just read before reading this field, so both sides
                        ' must agree.
                        oBW.Write(Me.LongFirma)
                        If Me.LongFirma > 0 Then
                            oBW.Write(mabFirma)
                        End If
                    End If
                End If

                'Forza al buffer a que se quede con los datos fichero origen
                oBW.Flush()
                'Enseña desde dónde leer
                oStream.Position = 0

                'Mueve el contenido de todo el Stream al arreglo de bytes
                ReDim abDatos(CInt(oStream.Length - 1))
                ' Flush and the rewind to position 0 must come first, or the reader would see an
                ' incomplete stream or start at its end. For an empty free-form body the stream
                ' length is 0 and an empty array is returned.
                oBR.Read(abDatos, 0, CInt(oStream.Length))
                'Cierra el stream y el lector
                oBR.Close()
                oBR = Nothing
                oBW.Close()
                oBW = Nothing
                oStream.Close()
                oStream = Nothing

                'Regresa el arreglo de bytes
                Return abDatos

            Catch ex As Exception
                Throw Excepciones.ConstruyeExcepcion(mstrModName, "BufferCompletoMensaje() [Get]", ex, _
                                         glng_ERR_OBTENIENDO_BUFFER_COMPLETO)
            End Try

        End Get
        Set(ByVal Value As Byte())
            '*****************************************************************
            'Toma el objeto en un solo buffer de bytes y llena las variables
            'locales con los datos correspondientes para poder ser manipulados
            'Como el buffer viene listo de la forma en que fue armado, primero hay
            'que saber si lo armó algún mensaje o objeto, o si se trató de algún
            'archivo o flujo de bytes
            '*****************************************************************
            Dim oStream As MemoryStream
            Dim oBW As BinaryWriter
            Dim oBR As BinaryReader
            Dim oEncoding As UTF8Encoding
            Dim lngTam As Integer
            Dim strTrabajo As String

            oStream = New MemoryStream
            oBW = New BinaryWriter(oStream)
            oBR = New BinaryReader(oStream)
            oEncoding = New UTF8Encoding

            ' Value of Nothing makes the first Write throw, which is reported as error 606.
            Try
                'Mete lo que venga en el Stream hacia el binary writer, y éste lo pasa al Stream
                'y lo deja ahí. Luego desde el reader lo pasa a lo que esté en el Value
                oBW.Write(Value)
                'Regresa el puntero de lectura al inicio (desde oBR)
                oBR.BaseStream.Position = 0
                'Si la longitud de Value es mayor que LongIDMensaje + 4 bytes
                'es posible que sea un Mensaje
                If Value.Length > (LongIDMensaje + 4) Then
                    'Trata de leer la longitud LongIDMensaje
                    lngTam = oBR.ReadInt32()
                    ' A buffer is taken as packed only when it is longer than 4 + 19 = 23 bytes,
                    ' its first Int32 equals the marker length and the next bytes spell the
                    ' marker. Otherwise it goes to ObjetoNoEsMensaje. A raw body that happens to
                    ' start this way is parsed as a packed message.
                    If lngTam = LongIDMensaje Then
                        'Trata de leer el contenido IDMensaje
                        strTrabajo = oEncoding.GetString(oBR.ReadBytes(lngTam))
                        If strTrabajo.Equals(Me.IDMensaje) Then
                            'Sí es un mensaje, continúa llenando las propiedades
                            'Lee el destinatario
                            lngTam = oBR.ReadInt32()
                            ' Empty names come back as "" rather than Nothing, while empty byte
                            ' fields below come back as Nothing.
                            mstrDestinatario = ""
                            If lngTam > 0 Then
                                mstrDestinatario = oEncoding.GetString(oBR.ReadBytes(lngTam))
                            End If
                            'Lee el remitente
                            lngTam = oBR.ReadInt32()
                            mstrRemitente = ""
                            If lngTam > 0 Then
                                mstrRemitente = oEncoding.GetString(oBR.ReadBytes(lngTam))
                            End If
                            'Lee los flags
                            mblnCifrado = oBR.ReadBoolean()
                            ' The Firmado value read here decides below whether a signature length
                            ' follows.
                            mblnFirmado = oBR.ReadBoolean()
                            'Lee la longitud del contenido de la llave simétrica
                            lngTam = oBR.ReadInt32()
                            'Vacía la llave simétrica
                            mabLlaveSimetrica = Nothing
                            ' A length of zero or below leaves the field Nothing. ReadBytes
                            ' returns fewer bytes than asked when the buffer ends early, so a cut
                            ' buffer gives a short field. A later ReadInt32 past the end throws,
                            ' which is reported as error 606.
                            If lngTam > 0 Then
                                'recupera los bytes de la llave simétrica
                                mabLlaveSimetrica = oBR.ReadBytes(lngTam)
                            End If

                            'Lee la longitud del contenido del vector de inicialización
                            lngTam = oBR.ReadInt32()
                            'Vacía el vector de inicialización
                            mabIV = Nothing
                            If lngTam > 0 Then
                                'Recupera los bytes del vector de inicialización
                                mabIV = oBR.ReadBytes(lngTam)
                            End If

                            'Lee la longitud del contenido del cuerpo del mensaje
                            lngTam = oBR.ReadInt32()
                            'Vacía el cuerpo del mensaje
                            mabCuerpo = Nothing
                            If lngTam > 0 Then
                                'Recupera los bytes del cuerpo del mensaje
                                mabCuerpo = oBR.ReadBytes(lngTam)
                            End If
                            'Siempre vacía la firma antes de tratar de llenar
                            mabFirma = Nothing
                            'Si el mensaje está firmado, la lee. Si no, sólo deja la firma en blanco
                            If Me.Firmado Then
                                'Lee la longitud del contenido de la firma del mensaje
                                lngTam = oBR.ReadInt32()
                                If lngTam > 0 Then
                                    'Recupera los bytes de la firma del mensaje
                                    mabFirma = oBR.ReadBytes(lngTam)
                                End If
                            End If
                        Else
                            GoTo ObjetoNoEsMensaje
                        End If
                    Else
                        GoTo ObjetoNoEsMensaje
                    End If
                Else
' Only the body is replaced here. Recipient, sender, flags, key, IV and signature keep their
' previous values, so if this instance was already marked signed or encrypted, the getter will
' pack this body with a header.
ObjetoNoEsMensaje:
                    'No es un mensaje, mete todo el flujo de bytes al cuerpo del objeto
                    oBR.BaseStream.Position = 0
                    ' The rewind drops any header bytes read during the checks, so the whole
                    ' buffer becomes the body.
                    mabCuerpo = oBR.ReadBytes(CInt(oStream.Length))
                End If

                oBR.Close()
                oBR = Nothing
                oBW.Close()
                oBW = Nothing
                oStream.Close()
                oStream = Nothing

            Catch ex As Exception
                Throw Excepciones.ConstruyeExcepcion(mstrModName, "BufferCompletoMensaje() [Set]", ex, _
                                         glng_ERR_COMPONIENDO_OBJETO_DESDE_BUFFER)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Clears the signature and the Firmado flag together so the getter writes no signature field.
    ''' Cifrado is untouched, so an encrypted message still packs with a header. Returns True
    ''' whenever it does not throw.
    ''' </summary>
    Public Function EliminarFirma(ByRef plngResult As Long) As Boolean Implements IMensajeBase.EliminarFirma
        '*********************************************************************
        'Borra la firma
        '*********************************************************************
        Try
            'Inicializa RESULT
            plngResult = 0

            'Borra la firma
            'Quita la firma. Borra lo que sea que hubiera ahí
            mabFirma = Nothing
            Firmado = False

            Return True

        Catch ex As Exception
            plngResult = glng_ERR_BORRANDO_FIRMA
            Throw Excepciones.ConstruyeExcepcion(mstrModName, "EliminarFirma()", ex, _
                                     glng_ERR_BORRANDO_FIRMA)
        End Try
    End Function

End Class
