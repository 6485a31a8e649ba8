''' <summary>
''' Describes a message as header fields, byte parts with read-only lengths, and the whole message
''' as one buffer. CifradorAsimetrico.VerificarDatosFirmados reads its Cuerpo and Firma to check a
''' signature. IPMensajeBase pairs such a message with a file path for saving and loading it. Most
''' members report status through a ByRef plngResult.
''' </summary>
Public Interface IMensajeBase

	Property BufferCompletoMensaje As Byte()

    ReadOnly Property IDMensaje As String
	Property Destinatario As String
	Property LlavePublicaDestinatario As String
	Property Remitente As String
    Property Usuario As String
    Property Cifrado As Boolean
    Property Firmado As Boolean
    Property LlaveSimetrica As Byte()
    Property IV As Byte()
    Property Cuerpo As Byte()
	Property Firma As Byte()

	ReadOnly Property LongIDMensaje As Integer
	ReadOnly Property LongDestinatario As Integer
	ReadOnly Property LongRemitente As Integer
	ReadOnly Property LongLlaveSimetrica As Integer
	ReadOnly Property LongIV As Integer
	ReadOnly Property LongCuerpo As Integer
    ReadOnly Property LongFirma As Integer

    Function Clon(ByRef plngResult As Long) As IMensajeBase
    Function EliminarFirma(ByRef plngResult As Long) As Boolean

End Interface

Public Interface IPMensajeBase
	Property MensajeBase As IMensajeBase
	Property RutaArchivo As String

	Function GuardaArchivo(ByRef plngResult As Long) As Boolean
	Function GuardaArchivoByteArray(ByRef plngResult As Byte()) As Boolean

	Function CargaArchivo(ByRef plngResult As Long) As Boolean
	Function CargaArchivoBinary(ByRef lsArreglo As Byte(), ByRef plngResult As Long) As Boolean
End Interface
