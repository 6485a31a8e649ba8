Imports Microsoft.Win32

''' <summary>
''' Signs a file with the branch key, encrypts it, decrypts it, verifies its signature and writes
''' the plain body back out, printing each file written.
''' </summary>
Module Ejemplo

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 OrElse args(0) = "" Then
            Console.WriteLine("Uso: mono Ejemplo.exe ARCHIVO")
            Return 1
        End If
        Dim archivo As String = args(0)
        Dim res As Long

        ' La parte de quien instala: el contenedor de llaves de la sucursal.
        Dim llave As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\IDCertificateStorage")
        If llave.GetValue("KeyRingSucursal") Is Nothing Then llave.SetValue("KeyRingSucursal", "CriptoIDSucursal")

        Dim cifrador As New CifradorMensaje
        Dim descifrador As New DescifradorMensaje
        cifrador.Firmar(archivo, archivo & ".firmado", res, "sucursal", 1)
        Console.WriteLine("Firmado:    " & archivo & ".firmado")
        cifrador.Cifrar(archivo & ".firmado", archivo & ".cifrado", "sucursal", res, "1")
        Console.WriteLine("Cifrado:    " & archivo & ".cifrado")
        descifrador.Descifrar(archivo & ".cifrado", archivo & ".descifrado", res, "", 1)
        Console.WriteLine("Descifrado: " & archivo & ".descifrado")
        Console.WriteLine("Firma válida: " & descifrador.VerificarFirma(archivo & ".descifrado", res, "sucursal", "1"))
        descifrador.QuitarFirma(archivo & ".descifrado", archivo & ".plano", res)
        Console.WriteLine("Sin firma:  " & archivo & ".plano")
        Return 0
    End Function

End Module
