''' <summary>
''' Encrypts and decrypts strings with DES, writing through a CryptoStream into a MemoryStream. Both
''' methods use the same fixed eight-byte IV and build the key from the UTF-8 bytes of the first
''' eight characters of the key string. Encrypt writes the UTF-8 text through an encryptor and
''' returns Base64. Decrypt Base64-decodes, writes through a decryptor and reads the UTF-8 text
''' back, so it only round-trips Encrypt output made with the same key string. DES needs exactly
''' eight key bytes, so a key that encodes to any other length throws. Any exception is caught and
''' its message is returned as the result.
''' </summary>
Public Class Encryption
    Public Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String


        '8bytes initilization
        Dim bytIV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim byKey() As Byte

        Try
            '8bytes of encryption key
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))

            Dim byteText() As Byte
            byteText = System.Text.Encoding.UTF8.GetBytes(strText)

            Dim objDES As New _
                System.Security.Cryptography.DESCryptoServiceProvider()

            Dim ms As New System.IO.MemoryStream
            Dim CStream As New System.Security.Cryptography.CryptoStream( _
                ms, objDES.CreateEncryptor(byKey, bytIV), _
                System.Security.Cryptography.CryptoStreamMode.Write)

            CStream.Write(byteText, 0, byteText.Length)

            CStream.FlushFinalBlock()

            Return System.Convert.ToBase64String(ms.ToArray)

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    Public Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String

        Dim byKey() As Byte
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Dim inputByteArray(strText.Length) As Byte

        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))

            Dim objDES As New System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, objDES.CreateDecryptor(byKey, IV), _
                                                                    System.Security.Cryptography.CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()

            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray(), 0, CInt(ms.Length))

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
End Class
