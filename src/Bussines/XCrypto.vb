' Hashes a string with SHA-1, MD5, SHA-256, SHA-384 or SHA-512 and returns the digest as Base64.
' Each public function only picks the algorithm and passes it to HashData.
Imports System.Security.Cryptography
Imports System.Text
Namespace Bussines
Public Class XCrypto

    Private Shared Function HashData(ByVal algo As HashAlgorithm, ByVal data As String) As String
        ' ASCII turns each non-ASCII character into '?', so texts differing only there hash alike.
        ' A 32-byte SHA-256 digest becomes 44 Base64 characters.
        Dim byteArr As Byte() = System.Text.Encoding.ASCII.GetBytes(data)
        Dim hashVal As Byte() = algo.ComputeHash(byteArr)
        Return System.Convert.ToBase64String(hashVal, 0, hashVal.Length)
    End Function
    Public Shared Function SHA(ByVal txt As String) As String
        Return HashData(New SHA1CryptoServiceProvider(), txt)
    End Function
    Public Shared Function MD5(ByVal txt As String) As String
        Return HashData(New MD5CryptoServiceProvider(), txt)
    End Function
    Public Shared Function SHA256(ByVal txt As String) As String
        Return HashData(New SHA256Managed(), txt)
    End Function
    Public Shared Function SHA384(ByVal txt As String) As String
        Return HashData(New SHA384Managed(), txt)
    End Function
    Public Shared Function SHA512(ByVal txt As String) As String
        Return HashData(New SHA512Managed(), txt)
    End Function
End Class
End Namespace
