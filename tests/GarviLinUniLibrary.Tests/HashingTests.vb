''' <summary>
''' Checks the library's hashing helpers against the digests of "abc". XCrypto gives each digest
''' Base64-encoded, while PushNotification.GetHash gives the MD5 as uppercase hex.
''' </summary>
Public Class HashingTests
    <Fact>
    Public Sub XCryptoGivesBase64Digests()
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", XCrypto.SHA("abc"))
        Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", XCrypto.MD5("abc"))
        Assert.Equal("ungWv48Bz+pBQUDeXa4iI7ADYaOWF3qctBD/YfIAFa0=", XCrypto.SHA256("abc"))
        Assert.Equal("ywB1P0WjXou1oD1pmsZQBycsMqsO3tFjGotgWkP/W+2AhgcroefMI1i67KE0yCWn", XCrypto.SHA384("abc"))
        Assert.Equal("3a81oZNherrMQXNJriBBMRLm+k6JqX6iCp7u5ktV05ohkpkqJ0/BqDa6PCOj/uu9RU1EI2Q86A4qmslPpUyknw==", XCrypto.SHA512("abc"))
    End Sub

    <Fact>
    Public Sub GetHashGivesUppercaseMd5Hex()
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", PushNotification.GetHash("abc"))
    End Sub
End Class
