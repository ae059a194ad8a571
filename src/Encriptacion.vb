Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports Microsoft.Win32


''' <summary>
''' Encrypts and decrypts strings with Triple DES, reading the Base64 key and initialization vector
''' from values under a LocalMachine registry key. Both public functions pick the key value by the
''' Llave argument and read the shared "Vector" value. They then build the algorithm through SetEnc
''' and push the bytes through a CryptoStream that writes into a MemoryStream. Ciphertext travels as
''' Base64 text and plaintext as UTF-8, and errors come back in the ByRef strError instead of being
''' thrown.
''' </summary>
Public Class Encriptacion
    ''' <summary>
    ''' Selects which registry value holds the key; any value other than PUBLICA uses the private
    ''' key value.
    ''' </summary>
    Public Enum Llave As Byte
        PUBLICA = 0
        PRIVADA = 1
    End Enum

    ''' <summary>
    ''' Both directions get their algorithm here, so encryption and decryption stay matched; the
    ''' stored key and vector must have sizes Triple DES accepts.
    ''' </summary>
    Private Function SetEnc() As SymmetricAlgorithm
        Return New TripleDESCryptoServiceProvider

    End Function


    Private Function getValorRegistro(ByVal strLlave As String, ByVal strNombreValor As String, ByVal strValorOmision As String, ByRef strError As String) As String
        '
        '   Obtiene el valor de una llave en el Registro del Sistema
        '
        Dim strValor As String = ""
        Dim objReg As RegistryKey
        Dim objKey As RegistryKey
        strError = ""
        ' Lookups are relative to HKEY_LOCAL_MACHINE, so strLlave must not include the hive name.
        objReg = Registry.LocalMachine
        Try
            objKey = objReg.OpenSubKey(strLlave)
            If Not objKey Is Nothing Then
                strValor = CStr(objKey.GetValue(strNombreValor))
            End If
        Catch ex As Exception
            strError = ex.Message

        Finally
            ' Runs even after an exception, so a missing key, a missing value or blank text all
            ' yield strValorOmision.
            If strValor Is Nothing OrElse strValor.Trim.Length = 0 Then
                strValor = strValorOmision
            End If
            objReg = Nothing
            If Not objKey Is Nothing Then objKey.Close()
            objKey = Nothing
        End Try
        Return strValor


    End Function
    ''' <summary>
    ''' Returns Base64 ciphertext, or an empty string with strError set when the stored key or
    ''' vector is unusable. With default PKCS7 padding, 5 UTF-8 bytes become one 8-byte block, 12
    ''' Base64 characters; 8 bytes become 16, or 24 characters.
    ''' </summary>
    Public Function getCadenaEncriptada(ByVal strCadena As String, _
    ByVal objLlave As Llave, _
     ByRef strError As String) As String

        Dim arrClear() As Byte
        Dim cs As CryptoStream
        Dim en As ICryptoTransform
        Dim strPrivateKey As String
        Dim strPrivateVector As String
        Dim Enc As SymmetricAlgorithm
        Dim mStream As MemoryStream
        Dim strEncValue As String
        Dim strRegKey As String = ""
        Dim strRegValue As String = ""
        Dim strRegIV As String = ""
        strPrivateKey = ""
        strPrivateVector = ""
        strEncValue = ""
        strError = ""
        Try
            strRegKey = "SOFTWARE\Ultimus\Propio"
            If objLlave = Llave.PUBLICA Then
                strRegValue = "LlavePubllica"
            Else
                strRegValue = "LlavePrivada"
            End If
            strRegIV = "Vector"
            ' Each lookup resets strError, so after the vector read only that read's error
            ' remains.
            strPrivateKey = getValorRegistro(strRegKey, strRegValue, "", strError)
            strPrivateVector = getValorRegistro(strRegKey, strRegIV, "", strError)

            Enc = SetEnc()
            en = Enc.CreateEncryptor(Convert.FromBase64String(strPrivateKey), Convert.FromBase64String(strPrivateVector))
            arrClear = Encoding.UTF8.GetBytes(strCadena)
            mStream = New MemoryStream()
            cs = New CryptoStream(mStream, en, CryptoStreamMode.Write)
            cs.Write(arrClear, 0, arrClear.Length)
            ' Writes the final padded block; without it the last partial block would never reach
            ' mStream.
            cs.FlushFinalBlock()
            cs.Close()
            ' MemoryStream.ToArray still returns the data after the CryptoStream has closed it.
            strEncValue = Convert.ToBase64String(mStream.ToArray())

        Catch ex As Exception
            strError = ex.Message
        End Try
        Return strEncValue

    End Function

    ''' <summary>
    ''' Reads the same registry values as getCadenaEncriptada, so text decrypts only with the Llave
    ''' member it was encrypted with.
    ''' </summary>
    Public Function getCadenaDesencriptada(ByVal strCadena As String, _
        ByVal objLlave As Llave, _
         ByRef strError As String) As String
        Dim strDecriptedValue As String = ""
        Dim strRegKey As String = "SOFTWARE\Ultimus\Propio"
        Dim strRegValue As String = ""
        Dim strRegIV As String = "Vector"
        Dim strPrivateKey As String = ""
        Dim strPrivateVector As String = ""
        If objLlave = Llave.PUBLICA Then
            strRegValue = "LlavePubllica"
        Else
            strRegValue = "LlavePrivada"
        End If
        strPrivateKey = getValorRegistro(strRegKey, strRegValue, "", strError)
        strPrivateVector = getValorRegistro(strRegKey, strRegIV, "", strError)
        ' Registry errors are discarded here, so strError reports only failures raised inside
        ' DecryptString.
        strError = ""
        strDecriptedValue = DecryptString(strCadena, strPrivateKey, strPrivateVector, strError)

        Return strDecriptedValue
    End Function


    Private Function DecryptString(ByVal Value As String, ByVal clave As String, ByVal IV As String, ByRef strError As String) As String
        Dim arrEncrypted() As Byte
        Dim Des As SymmetricAlgorithm
        Dim cryptoStream As CryptoStream
        Dim ct As ICryptoTransform
        Dim MemoryStream As MemoryStream
        Dim Resultado As String
        Try
            Des = SetEnc()
            ' The key, the vector and Value are all Base64; malformed text raises an exception
            ' that is caught and reported in strError.
            ct = Des.CreateDecryptor(Convert.FromBase64String(clave), Convert.FromBase64String(IV))
            arrEncrypted = Convert.FromBase64String(Value)
            MemoryStream = New MemoryStream()
            cryptoStream = New CryptoStream(MemoryStream, ct, CryptoStreamMode.Write)
            cryptoStream.Write(arrEncrypted, 0, arrEncrypted.Length)
            cryptoStream.FlushFinalBlock()
            cryptoStream.Close()
            ' Decodes as UTF-8, matching the encoding used by getCadenaEncriptada.
            Resultado = Encoding.UTF8.GetString(MemoryStream.ToArray())
        Catch ex As Exception
            strError = ex.Message
        Finally
            MemoryStream = Nothing
            cryptoStream = Nothing
        End Try
        Return Resultado


    End Function


End Class
