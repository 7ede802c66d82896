Imports System
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Public Module Cryptage
    Public Function EncryptData(ByVal strToEncrypt As String) As String

        Dim TDESKey As Byte()
        Dim EncData As Byte() = Nothing

        ' Setup a utf8 text encoding
        Dim textConverter As UTF8Encoding = New UTF8Encoding()

        ' Create a new MD5 Crypto Service provider to compute key for encryption
        Dim md5CSP As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

        Dim Data As Byte()

        'Get TDESKey from the application settings
        TDESKey = md5CSP.ComputeHash(textConverter.GetBytes(My.Settings.TDESkey))

        ' Setup cryptographic service provider to use triple des
        Dim tdesProvider As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()

        If Not String.IsNullOrEmpty(strToEncrypt) Then

            'Set TDESKey as key for the TDESProvider
            tdesProvider.Key = TDESKey

            'Use ECB CipherMode
            tdesProvider.Mode = CipherMode.ECB

            'Padding mode pkcs7 pads the rest of the block with the number length of pad
            tdesProvider.Padding = PaddingMode.PKCS7

            ' Convert the text we bring in to a byte array
            Data = textConverter.GetBytes(strToEncrypt)

            Try

                ' Create an encryptor to perform the stream transform
                Dim desEncrypt As ICryptoTransform = tdesProvider.CreateEncryptor()

                ' Transform and return encrypted data
                EncData = desEncrypt.TransformFinalBlock(Data, 0, Data.Length)

            Catch ex As Exception
                ' Do nothing
            Finally

                ' Clear the tdesProvider 
                tdesProvider.Clear()

                ' Clear the md5CSP 
                md5CSP.Clear()

            End Try

            ' Convert base 64 string
            Return Convert.ToBase64String(EncData)
        Else
            Return String.Empty
        End If

    End Function

    Public Function DecryptData(ByVal strToDecrypt As String) As String

        Dim TDESKey As Byte()
        Dim DecData As Byte() = Nothing

        ' Setup a utf8 text encoding
        Dim textConverter As UTF8Encoding = New UTF8Encoding()

        ' Create a new MD5 Crypto Service provider to compute key for encryption
        Dim md5CSP As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

        Dim Data As Byte()

        'Get TDESKey from the application settings
        TDESKey = md5CSP.ComputeHash(textConverter.GetBytes(My.Settings.TDESkey))

        ' Setup cryptographic service provider to use triple des
        Dim tdesProvider As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()

        If Not String.IsNullOrEmpty(strToDecrypt) Then

            'Set TDESKey as key for the TDESProvider
            tdesProvider.Key = TDESKey

            'Use ECB CipherMode
            tdesProvider.Mode = CipherMode.ECB

            'Padding mode pkcs7 pads the rest of the block with the number length of pad
            tdesProvider.Padding = PaddingMode.PKCS7

            ' Convert the text we bring in to a byte array
            Data = Convert.FromBase64String(strToDecrypt)

            Try

                ' Create an decryptor to perform the stream transform
                Dim desDecrypty As ICryptoTransform = tdesProvider.CreateDecryptor()

                ' Transform and return decrypted data
                DecData = desDecrypty.TransformFinalBlock(Data, 0, Data.Length)

            Catch ex As Exception
                ' Do nothing
            Finally

                ' Clear the tdesProvider 
                tdesProvider.Clear()

                ' Clear the md5CSP 
                md5CSP.Clear()

            End Try

            ' Convert byte to string
            Return textConverter.GetString(DecData)
        Else
            Return String.Empty
        End If

    End Function
End Module
