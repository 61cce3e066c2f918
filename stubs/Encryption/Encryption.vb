' Stand-in for the outside "Encryption" class library that FDFApp's FDFEncryptData2* and
' FDFDecryptData2* methods call (Symmetric, Data, Asymmetric). No package registry serves it, so
' this is a small working replacement written from those callers on System.Security.Cryptography,
' holding only the members they use.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption

    ''' <summary>Bytes with a text view: the key, the plain data and the cipher data.</summary>
    Public Class Data
        Private _bytes As Byte() = New Byte() {}

        Public Sub New()
        End Sub

        ''' <summary>The UTF-8 bytes of the text.</summary>
        Public Sub New(ByVal text As String)
            _bytes = Encoding.UTF8.GetBytes(text)
        End Sub

        Public Sub New(ByVal bytes As Byte())
            _bytes = bytes
        End Sub

        Public ReadOnly Property Bytes() As Byte()
            Get
                Return _bytes
            End Get
        End Property

        ''' <summary>The bytes read as UTF-8 text.</summary>
        Public Overrides Function ToString() As String
            Return Encoding.UTF8.GetString(_bytes)
        End Function
    End Class

    ''' <summary>Encrypts and decrypts a stream with a symmetric algorithm and a text key.</summary>
    Public Class Symmetric
        Public Enum Provider
            Rijndael
        End Enum

        Private Shared ReadOnly DefaultIV As Byte() = Encoding.ASCII.GetBytes("FDFApp.Symmetric")
        Private ReadOnly _algorithm As SymmetricAlgorithm

        Public Sub New(ByVal provider As Provider, ByVal useDefaultInitializationVector As Boolean)
            _algorithm = New RijndaelManaged()
            If useDefaultInitializationVector Then _algorithm.IV = DefaultIV
        End Sub

        ''' <summary>The key text; the cipher key is its SHA-256 hash.</summary>
        Public WriteOnly Property Key() As Data
            Set(ByVal value As Data)
                Using sha As SHA256 = SHA256.Create()
                    _algorithm.Key = sha.ComputeHash(value.Bytes)
                End Using
            End Set
        End Property

        Public Function Encrypt(ByVal plain As Stream) As Data
            Return Transform(plain, _algorithm.CreateEncryptor())
        End Function

        ''' <summary>Throws CryptographicException when the key is wrong or the data is not cipher text.</summary>
        Public Function Decrypt(ByVal cipher As Stream) As Data
            Return Transform(cipher, _algorithm.CreateDecryptor())
        End Function

        Private Shared Function Transform(ByVal input As Stream, ByVal transformer As ICryptoTransform) As Data
            Using output As New MemoryStream()
                Using crypto As New CryptoStream(output, transformer, CryptoStreamMode.Write)
                    input.CopyTo(crypto)
                    crypto.FlushFinalBlock()
                    Return New Data(output.ToArray())
                End Using
            End Using
        End Function
    End Class

    ''' <summary>The callers only create one; they call none of its members.</summary>
    Public Class Asymmetric
    End Class

End Namespace
