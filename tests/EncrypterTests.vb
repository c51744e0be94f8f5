''' <summary>
''' The Encrypter writes and reads the info files and checks the licence.
''' </summary>
Public Class EncrypterTests

    ''' <summary>
    ''' Two separate instances built from the same key string must agree, so the key alone decides
    ''' the result; the NotEqual check rules out output equal to the input.
    ''' </summary>
    <Fact>
    Public Sub TextEncryptedWithAKeyDecryptsToItselfWithThatKey()
        Dim text As String = "Modification Date : 01/02/2026" & Environment.NewLine & "Object Name  :       Tank 1"
        Dim encrypted As String = New Encrypter("info key").EncryptData(text)

        Assert.NotEqual(text, encrypted)
        Assert.Equal(text, New Encrypter("info key").DecryptData(encrypted))
    End Sub

    ''' <summary>
    ''' A wrong key and empty input each give empty text instead of an exception.
    ''' </summary>
    <Fact>
    Public Sub AnotherKeyOrAnEmptyLicenceDecryptsToEmptyText()
        Dim encrypted As String = New Encrypter("adapter one").EncryptData("CREATED BY")

        Assert.Equal("", New Encrypter("adapter two").DecryptData(encrypted))
        Assert.Equal("", New Encrypter("adapter one").DecryptData(""))
    End Sub

End Class
