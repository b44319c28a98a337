Imports System.Security.Cryptography


Namespace Security
Public Class Encryption

    ''' <summary>
    ''' Salt should be unique for each security realm (URL, mobile app, etc)
    ''' </summary>
    Public Shared Function Hash(ByVal input As String, ByVal salt As String) As String
        ' HMAC-SHA256 keyed with the salt, so the same input and salt always give the same hash.
        Dim hashString As String = ""
        'create byte array for the value you are encrypting
        Dim valueByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
        'create byte array for the salt
        Dim saltByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(salt)

        Using hMAC As New HMACSHA256(saltByteArray)
            'create the pre-hashed code
            hashString = BELNOVIK.Common.StringMethods.ToHexString(hMAC.ComputeHash(valueByteArray))
        End Using
        'return the hashed string
        Return hashString
    End Function

    Public Shared Function CreateSalt(ByVal size As Integer) As String

        ' Generate a cryptographic random number.

        ' size is a byte count, and the Base64 length is 4*ceil(size/3). Example: 16 bytes gives
        ' 24 characters, and 0 gives an empty string.
        Dim buff() As Byte = New Byte(size - 1) {}
        Using rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider
            rng.GetBytes(buff)
        End Using
        ' Return a Base64 string representation of the random number.
        Return Convert.ToBase64String(buff)
    End Function

    Public Shared Function RandomInt64(Optional startIndex As Int64 = 10000000, Optional endIndex As Int64 = Int64.MaxValue) As Int64
        Dim RandomNumber As Int64 = 0

        If startIndex > endIndex Then
            Throw New Exception("startIndex must be larger than endIndex")
        End If

        'Generate a cryptographic random number using the cryptographic service provider
        Dim randomBytes(7) As Byte
        Using rnd As New RNGCryptoServiceProvider
            rnd.GetBytes(randomBytes)
        End Using
        ' Masking the sign bit gives two values from 0 to 2^31-1, so a*2^32+b is never negative
        ' and cannot overflow. Example: a=1, b=2 gives 4294967298.
        Dim a As Integer = BitConverter.ToInt32(randomBytes, 0) And Integer.MaxValue
        Dim b As Integer = BitConverter.ToInt32(randomBytes, 4) And Integer.MaxValue
        RandomNumber = (Convert.ToInt64(a) << 32) + Convert.ToInt64(b)
        ' Decimal keeps endIndex - startIndex + 1 from overflowing; the result lies from startIndex
        ' to endIndex.
        Return startIndex + CLng(RandomNumber Mod (CDec(endIndex) - startIndex + 1))
    End Function

End Class
End Namespace
