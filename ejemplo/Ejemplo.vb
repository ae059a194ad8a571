''' <summary>
''' Command-line driver that encrypts or decrypts each text argument with the key named in the
''' second argument, printing each result and then any error text the call reported.
''' </summary>
Module Ejemplo
    Sub Main(ByVal arrArgs() As String)
        Dim objEnc As New Encriptacion
        Dim objLlave As Encriptacion.Llave
        Dim strError As String = ""
        Dim i As Integer
        If arrArgs.Length < 3 Then
            Console.WriteLine("Uso: Ejemplo cifrar|descifrar publica|privada texto [texto...]")
            Return
        End If
        ' The key name is matched against Encriptacion.Llave ignoring case, so "publica" and
        ' "PUBLICA" parse to the same value.
        objLlave = [Enum].Parse(GetType(Encriptacion.Llave), arrArgs(1), True)
        For i = 2 To arrArgs.Length - 1
            ' Only the exact lowercase word "cifrar" encrypts; any other first argument decrypts.
            If arrArgs(0) = "cifrar" Then
                Console.WriteLine(objEnc.getCadenaEncriptada(arrArgs(i), objLlave, strError))
            Else
                Console.WriteLine(objEnc.getCadenaDesencriptada(arrArgs(i), objLlave, strError))
            End If
            If strError <> "" Then Console.WriteLine(strError)
        Next
    End Sub
End Module
