' Hashes a string with a chosen algorithm and returns the digest as Base64 text. Each public
' method builds its own algorithm object and hands it to the shared helper.
Imports System.Security.Cryptography

Public Class XCrypto

    Private Shared Function HashData(ByVal algo As HashAlgorithm, ByVal data As String) As String
        Dim bytes As Byte()
        Dim hash() As Byte

        ' Characters outside ASCII become '?' before hashing.
        bytes = System.Text.Encoding.ASCII.GetBytes(data)
        hash = algo.ComputeHash(bytes)

        ' A 20-byte SHA-1 digest gives 28 Base64 characters, and a 16-byte MD5 digest gives 24.
        Return Convert.ToBase64String(hash, 0, hash.Length) '不建議使用 ToString()
    End Function
    Public Shared Function SHA(ByVal txt As String) As String
        Dim algo As New SHA1CryptoServiceProvider()
        Return HashData(algo, txt)
    End Function
    Public Shared Function MD5(ByVal txt As String) As String
        Dim algo As New MD5CryptoServiceProvider()
        Return HashData(algo, txt)

    End Function
    Public Shared Function SHA256(ByVal txt As String) As String
        Dim algo As New SHA256Managed()
        Return HashData(algo, txt)
    End Function
    Public Shared Function SHA384(ByVal txt As String) As String
        Dim algo As New SHA384Managed()
        Return HashData(algo, txt)
    End Function
    Public Shared Function SHA512(ByVal txt As String) As String
        Dim algo As New SHA512Managed()
        Return HashData(algo, txt)
    End Function


End Class
