Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32

' The registry and the key containers are shared by the whole machine.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the deployer's part for the tests: the registry values, the branch key container and the
''' central certificate that the library reads, and the connection string of the local database.
''' </summary>
Friend Module Ambiente

    Friend Const Sucursal As String = "CriptoIDPruebasSucursal"
    Friend ReadOnly CS As String = If(Environment.GetEnvironmentVariable("CRIPID_CS"),
        "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=cripid;Uid=cripid;Pwd=cripid;")
    Friend ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos")

    Friend Sub Preparar()
        Dim k As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\IDCertificateStorage")
        k.SetValue("KeyRingSucursal", Sucursal)
        k.SetValue("KeyRing", Sucursal)
        k.SetValue("KeyRingCentral", Path.Combine(Datos, "central.cer"))
        k.SetValue("KeyPair", File.ReadAllText(Path.Combine(Datos, "central.xml")).Trim())
        File.Copy(Path.Combine(Datos, "central.cer"), "C:\certificados\syvirix.cer", True)
    End Sub

    Friend Function LlavePublicaSucursal() As String
        Return New RSACryptoServiceProvider(New CspParameters With {.KeyContainerName = Sucursal, .KeyNumber = KeyNumber.Signature}).ToXmlString(False)
    End Function

    Friend Function Mensaje(ByVal texto As String) As MensajeBase
        Return New MensajeBase With {.CuerpoString = texto, .Remitente = "sucursal", .Destinatario = "central"}
    End Function

    Friend Function Archivo(ByVal nombre As String, Optional ByVal texto As String = Nothing) As String
        Dim ruta As String = Path.Combine(Path.GetTempPath(), "cripid-" & nombre)
        If texto Is Nothing Then File.Delete(ruta) Else File.WriteAllText(ruta, texto)
        Return ruta
    End Function

End Module
