Imports System.Data.Odbc
Imports System.Data
''' <summary>
''' Contract for storing recipients, their public keys and certificates. ObtenerLlavePublica takes
''' its connection string explicitly as lsCS instead of only through CS.
''' </summary>
Public Interface IPersistencia

	Property CS As String
	Function ObtenerLlavePublica(ByVal pstrNombreDestinatario As String, ByRef plngResult As Long, ByVal lsCS As String) As String
	Function ObtenerDestinatarios(ByRef plngResult As Long) As DataSet
	Function ObtenerCertificados(ByRef plngResult As Long, ByVal Usrid As String) As DataSet
    Sub BajaDestinatario(ByVal pstrNbDestinatario As String, ByRef plngResult As Long)
End Interface
