Imports BELNOVIK.Security
Imports Xunit

Public Class SecurityTests
    <Fact>
    Public Sub HashIsHmacSha256HexKeyedWithTheSalt()
        ' RFC 4231, test case 2.
        Assert.Equal("5bdcc146bf60754e6a042426089575c75a003f089d2739839dec58b964ec3843", Encryption.Hash("what do ya want for nothing?", "Jefe"))
        ' The same text and salt always give the same digest, so a stored hash can be recomputed
        ' and compared.
        Assert.Equal(Encryption.Hash("secret", "realm-a"), Encryption.Hash("secret", "realm-a"))
        ' Changing only the salt changes the digest.
        Assert.NotEqual(Encryption.Hash("secret", "realm-a"), Encryption.Hash("secret", "realm-b"))
    End Sub

    <Fact>
    Public Sub CreateSaltIsBase64OfThatManyRandomBytes()
        Dim salt As String = Encryption.CreateSalt(16)
        ' The argument counts raw bytes, not characters: the 24-character Base64 string decodes
        ' back to exactly 16 bytes.
        Assert.Equal(16, Convert.FromBase64String(salt).Length)
        Assert.NotEqual(salt, Encryption.CreateSalt(16))
    End Sub

    <Fact>
    Public Sub RandomInt64StaysInItsRangeAndRejectsAStartAfterTheEnd()
        For i As Integer = 1 To 100
            Assert.True(Encryption.RandomInt64() >= 0)
            Assert.InRange(Encryption.RandomInt64(5, 7), 5L, 7L)
        Next
        ' Assert.Throws matches the exact type, so a start after the end must raise a plain
        ' Exception rather than a subclass.
        Assert.Throws(Of Exception)(Function() Encryption.RandomInt64(10, 5))
    End Sub
End Class
