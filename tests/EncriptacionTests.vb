''' <summary>
''' Tests Encriptacion against keys and an IV that the constructor writes to the registry. The tests
''' check its output by decrypting it independently with TripleDES, and they check round trips, bad
''' input and a missing IV.
''' </summary>
Public Class EncriptacionTests
    Private Const strRegKey As String = "SOFTWARE\Ultimus\Propio"
    Private Const strTexto As String = "Canción del señor"
    Private objEnc As New Encriptacion
    Private objLlaves As New Dictionary(Of Encriptacion.Llave, Byte())
    Private arrVector() As Byte

    Public Sub New()
        ' Llaves e IV nuevos donde el código los lee (MONO_REGISTRY_PATH apunta a una carpeta temporal)
        Dim objKey As RegistryKey = Registry.LocalMachine.CreateSubKey(strRegKey)
        objLlaves(Encriptacion.Llave.PUBLICA) = TripleDES.Create().Key
        objLlaves(Encriptacion.Llave.PRIVADA) = TripleDES.Create().Key
        arrVector = TripleDES.Create().IV
        objKey.SetValue("LlavePubllica", Convert.ToBase64String(objLlaves(Encriptacion.Llave.PUBLICA)))
        objKey.SetValue("LlavePrivada", Convert.ToBase64String(objLlaves(Encriptacion.Llave.PRIVADA)))
        objKey.SetValue("Vector", Convert.ToBase64String(arrVector))
        objKey.Close()
    End Sub

    <Fact>
    Public Sub CifraConCadaLlaveDelRegistro()
        Dim strError As String = "x"
        Dim arrCifrado() As Byte
        Dim objCifrados As New List(Of String)
        For Each objLlave As Encriptacion.Llave In objLlaves.Keys
            objCifrados.Add(objEnc.getCadenaEncriptada(strTexto, objLlave, strError))
            Assert.Equal("", strError)
            arrCifrado = Convert.FromBase64String(objCifrados.Last)
            ' This shows the output is Base64 of TripleDES ciphertext over UTF-8 text, using the
            ' library's default mode and padding with the registry key and IV.
            Assert.Equal(strTexto, Encoding.UTF8.GetString(TripleDES.Create().CreateDecryptor(objLlaves(objLlave), arrVector).TransformFinalBlock(arrCifrado, 0, arrCifrado.Length)))
        Next
        Assert.NotEqual(objCifrados(0), objCifrados(1))
    End Sub

    <Fact>
    Public Sub DescifraLoCifradoConCadaLlave()
        Dim strError As String = ""
        For Each objLlave As Encriptacion.Llave In objLlaves.Keys
            Assert.Equal(strTexto, objEnc.getCadenaDesencriptada(objEnc.getCadenaEncriptada(strTexto, objLlave, strError), objLlave, strError))
        Next
    End Sub

    <Fact>
    Public Sub NoDevuelveTextoCuandoNoSePuedeDescifrar()
        Dim strError As String = ""
        ' "xyz!" cannot be Base64-decoded because '!' is outside the alphabet, so decryption must
        ' fail and report an error.
        Assert.True(String.IsNullOrEmpty(objEnc.getCadenaDesencriptada("xyz!", Encriptacion.Llave.PUBLICA, strError)))
        Assert.NotEqual("", strError)
    End Sub

    <Fact>
    Public Sub SinVectorEnElRegistroDevuelveError()
        Dim strError As String = ""
        Registry.LocalMachine.OpenSubKey(strRegKey, True).DeleteValue("Vector")
        Assert.Equal("", objEnc.getCadenaEncriptada(strTexto, Encriptacion.Llave.PUBLICA, strError))
        Assert.NotEqual("", strError)
    End Sub
End Class
