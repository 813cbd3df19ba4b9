Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace EldeNix.Security

    ''' <summary>
    ''' Wraps TripleDES encryption and decryption around the stored key and IV. Each public call
    ''' builds a fresh encryptor or decryptor from the current fields, so changing Key or iV affects
    ''' only later calls.
    ''' </summary>
    Public Class EldeNixSecurity
        Private des As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        Private utf8 As UTF8Encoding = New UTF8Encoding()
        Private keyValue As Byte()
        Private iVValue As Byte()
        Public Property Key() As Byte()
            Get
                Return keyValue
            End Get
            Set(ByVal value As Byte())
                keyValue = value
            End Set
        End Property

        Public Property iV() As Byte()
            Get
                Return iVValue
            End Get
            Set(ByVal value As Byte())
                iVValue = value
            End Set
        End Property

        ''' <summary>
        ''' The key must fit TripleDES and the IV must match its 8-byte block, or
        ''' CreateEncryptor/CreateDecryptor throws on first use.
        ''' </summary>
        Public Sub New(ByVal key As Byte(), ByVal iV As Byte())
            keyValue = key
            iVValue = iV
        End Sub

        Public Function Decrypt(ByVal bytes As Byte()) As Byte()
            Return Transform(bytes, des.CreateDecryptor(keyValue, iVValue))
        End Function

        Public Function Encrypt(ByVal bytes As Byte()) As Byte()
            Return Transform(bytes, des.CreateEncryptor(keyValue, iVValue))
        End Function

        ''' <summary>
        ''' Reverses the string Encrypt: Base64 text back to cipher bytes, decrypt, then UTF-8
        ''' decode. Text that is not valid Base64 makes FromBase64String throw.
        ''' </summary>
        Public Function Decrypt(ByVal text As String) As String
            Dim input As Byte() = Convert.FromBase64String(text)
            Dim bytes As Byte() = Transform(input, des.CreateDecryptor(keyValue, iVValue))
            Return utf8.GetString(bytes)
        End Function

        ''' <summary>
        ''' Example: "hello" gives 5 UTF-8 bytes, padded to one 8-byte block under the provider's
        ''' default PKCS7 padding, then 12 Base64 characters.
        ''' </summary>
        Public Function Encrypt(ByVal text As String) As String
            Dim input As Byte() = utf8.GetBytes(text)
            Dim bytes As Byte() = Transform(input, des.CreateEncryptor(keyValue, iVValue))
            Return Convert.ToBase64String(bytes)
        End Function

        ''' <summary>
        ''' Pushes the whole input through the transform into a memory stream and copies the result
        ''' out as a new array.
        ''' </summary>
        Private Function Transform(ByVal input As Byte(), ByVal cryptoTransform As ICryptoTransform) As Byte()
            ' create the necessary streams
            Dim memStream As MemoryStream = New MemoryStream()
            Dim cryptStream As CryptoStream = New CryptoStream(memStream, cryptoTransform, CryptoStreamMode.Write)
            ' transform the bytes as requested
            cryptStream.Write(input, 0, input.Length)
            ' Writes the last partial block, adding padding on encrypt or checking and removing it
            ' on decrypt. Without it the trailing bytes would be missing from the output.
            cryptStream.FlushFinalBlock()
            ' read the memory stream and convert to byte array
            memStream.Position = 0
            ' The upper bound is Length - 1, so the array holds exactly Length bytes. A length of
            ' 0 gives an empty array.
            Dim result(CInt(memStream.Length - 1)) As Byte
            memStream.Read(result, 0, result.Length)
            ' close and release the streams
            memStream.Close()
            cryptStream.Close()
            ' hand back the transformed buffer
            Return result
        End Function
    End Class
End Namespace
