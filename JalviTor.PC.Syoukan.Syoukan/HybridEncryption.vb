' Encrypts a file with a fresh AES key and IV, and encrypts that key with a fixed RSA public key.
' EncryptFile_Hybrid writes the IV in the clear, then the RSA-encrypted AES key through
' WriteEncryptedData and PublicKey_Encryption, then the AES ciphertext of the source read in
' 1024-byte chunks. The output is therefore IV, key block, then ciphertext, in that order. All
' members are shared, and the private constructor blocks instances.
Imports System.Security.Cryptography
Imports System.IO

''' ----------------------------------------------------------------------------------------------------------------------
''' <summary>
''' <br>使用サービスプロバイダ : RSACryptoServiceProvider</br>
''' </summary>
''' ----------------------------------------------------------------------------------------------------------------------
Public Class HybridEncryption
    Private Sub New() 'コンストラクタを隠す
    End Sub
    '.NET Framework 2.0以降で公開鍵を保存するのに適している XmlString 形式の公開鍵
    Private Shared ReadOnly _RSAPublicKey As String = "<RSAKeyValue><Modulus>yADymO2khMbUOYLxmogIDA3a25bpb8Gbuv2nP4yig2G/LYmASJLODXSv2BUgPqMEjB39xjCO3ULOaO9BwhucIagRRRpMe3RlioAcDrTFyoZAxE4B+82bnFaBWhPPfyIEx2FZO5b63p0/MJ8WJ8yW+r/MUQenp2o25c1P0TcZNo3l8r4U+ji6YgDGzeN9u48G3wmjxajHjje0SayPSLoTlFH49x7glQhTAvXybPDBiqeg/e0fSQ2Mu4z6Rwm2yAhmd2LqdN4HuISkpH7k3qr6Tj5H1c9NXFZVMVctx8Jq3Msy27DcPLab0NIVKc+TVsrg6EyPJBg+8Edlj3veeeQ8iQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Public Shared ReadOnly Property RSAPublicKey() As String
        Get
            Return _RSAPublicKey
        End Get
    End Property

    ''' <summary>
    ''' Loads only public-key XML, so this provider can encrypt but not decrypt; Encrypt with False
    ''' uses PKCS#1 v1.5 padding, so the result is always as long as the modulus in bytes.
    ''' </summary>
    Public Shared Function PublicKey_Encryption(commonKey As Byte(), publicKey As String) As Byte()
        'RSACryptoServiceProviderオブジェクトの作成
        Dim rsa As New RSACryptoServiceProvider()

        'XmlStringの公開鍵を読み込む
        rsa.FromXmlString(publicKey)

        'データを公開鍵で暗号化する
        Dim encryptedData As Byte() = rsa.Encrypt(commonKey, False)

        Return encryptedData
    End Function

    ''' <summary>
    ''' Receives the AES key, not file data; the key block follows the IV directly in the stream.
    ''' </summary>
    Private Shared Sub WriteEncryptedData(outFs As FileStream, data As Byte())
        '公開鍵を使ってAESのキーを暗号化
        Dim encryptedDataKey As Byte() = HybridEncryption.PublicKey_Encryption(data, HybridEncryption.RSAPublicKey)
        'ファイルへの書き込み
        outFs.Write(encryptedDataKey, 0, encryptedDataKey.Length)
    End Sub

    Public Shared Sub EncryptFile_Hybrid(sourceFile As String, destFile As String)

        'AesCryptoServiceProviderで新しいキーを生成する
        Dim aesCSP As New AesCryptoServiceProvider()
        ' AesCryptoServiceProvider defaults to a 256-bit key, 128-bit blocks, CBC mode and PKCS7
        ' padding.
        aesCSP.GenerateKey()
        aesCSP.GenerateIV()

        ' FileMode.Create truncates an existing destFile; the caller passes a fresh timestamped
        ' name.
        Using outFs As New FileStream(destFile, FileMode.Create, FileAccess.Write)
            Using inFs As New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
                'AesCryptoServiceProviderの初期化ベクトルを書き込む
                outFs.Write(aesCSP.IV, 0, aesCSP.IV.Length)

                '公開鍵を使ってAESのキーを暗号化
                WriteEncryptedData(outFs, aesCSP.Key)

                Using encryptor As ICryptoTransform = aesCSP.CreateEncryptor()
                    Using encStream As New CryptoStream(outFs, encryptor, CryptoStreamMode.Write)
                        Dim data As Byte() = New Byte(1023) {}
                        Dim len As Integer

                        Do
                            ' Read can return fewer than 1024 bytes, so only len bytes are passed
                            ' on.
                            len = inFs.Read(data, 0, data.Length)
                            'EOF
                            If len = 0 Then
                                Exit Do
                            End If
                            '暗号化
                            encStream.Write(data, 0, len)
                        Loop
                        ' Pads and writes the last block; for example, a 1,000-byte source gives
                        ' 1,008 bytes of ciphertext (63 blocks of 16).
                        encStream.FlushFinalBlock()
                    End Using
                End Using
            End Using
        End Using
    End Sub
End Class
