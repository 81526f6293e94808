' Stand-in for the outside Encryption library that src/mdl_Globals.vb uses, written from those
' callers alone: Symmetric (Provider.Rijndael) encrypts and decrypts a Stream with a Data key, using
' System.Security.Cryptography's Rijndael.
Imports System.IO
Imports System.Security.Cryptography

Namespace Encryption

    ''' <summary>
    ''' A block of bytes, made from text (UTF-8) or from the result of Encrypt and Decrypt.
    ''' </summary>
    Public Class Data

        Private _byt_Data As Byte()

        Public Sub New(ByVal str_Text As String)
            _byt_Data = System.Text.Encoding.UTF8.GetBytes(str_Text)
        End Sub

        Friend Sub New(ByVal byt_Data As Byte())
            _byt_Data = byt_Data
        End Sub

        Public ReadOnly Property Bytes As Byte()
            Get
                Return _byt_Data
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.UTF8.GetString(_byt_Data)
            End Get
        End Property

    End Class

    Public Class Symmetric

        Public Enum Provider
            Rijndael
        End Enum

        Private _sym_Algorithm As SymmetricAlgorithm
        Private _bln_DefaultIV As Boolean

        ''' <summary>
        ''' With useDefaultInitializationVector the IV is fixed, so the same key and text always give
        ''' the same bytes; without it a random IV is written in front of each result.
        ''' </summary>
        Public Sub New(ByVal prv_Provider As Provider, ByVal useDefaultInitializationVector As Boolean)
            _sym_Algorithm = Rijndael.Create()
            _bln_DefaultIV = useDefaultInitializationVector
        End Sub

        Public Function Encrypt(ByVal str_Input As Stream, ByVal dat_Key As Data) As Data
            Dim byt_IV As Byte() = func_DefaultIV()
            If Not _bln_DefaultIV Then byt_IV = _sym_Algorithm.IV
            Using mem_Output As New MemoryStream
                If Not _bln_DefaultIV Then mem_Output.Write(byt_IV, 0, byt_IV.Length)
                Using crs_Crypto As New CryptoStream(mem_Output, _sym_Algorithm.CreateEncryptor(func_Key(dat_Key), byt_IV), CryptoStreamMode.Write)
                    str_Input.CopyTo(crs_Crypto)
                End Using
                Return New Data(mem_Output.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' A wrong key or damaged input throws a CryptographicException.
        ''' </summary>
        Public Function Decrypt(ByVal str_Input As Stream, ByVal dat_Key As Data) As Data
            Dim byt_IV As Byte() = func_DefaultIV()
            If Not _bln_DefaultIV AndAlso str_Input.Read(byt_IV, 0, byt_IV.Length) < byt_IV.Length Then
                Throw New CryptographicException("The data is too short to hold its initialisation vector")
            End If
            Using mem_Output As New MemoryStream
                Using crs_Crypto As New CryptoStream(str_Input, _sym_Algorithm.CreateDecryptor(func_Key(dat_Key), byt_IV), CryptoStreamMode.Read)
                    crs_Crypto.CopyTo(mem_Output)
                End Using
                Return New Data(mem_Output.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' Fits the key to the smallest Rijndael key size (16, 24 or 32 bytes) that holds it, padding
        ''' with zeros, or cuts it to 32 bytes.
        ''' </summary>
        Private Function func_Key(ByVal dat_Key As Data) As Byte()
            Dim int_Size As Integer = 32
            If dat_Key.Bytes.Length <= 24 Then int_Size = 24
            If dat_Key.Bytes.Length <= 16 Then int_Size = 16
            Dim byt_Key(int_Size - 1) As Byte
            Array.Copy(dat_Key.Bytes, byt_Key, Math.Min(int_Size, dat_Key.Bytes.Length))
            Return byt_Key
        End Function

        Private Function func_DefaultIV() As Byte()
            Dim byt_IV(_sym_Algorithm.BlockSize \ 8 - 1) As Byte
            Return byt_IV
        End Function

    End Class

End Namespace
