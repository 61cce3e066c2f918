Imports FDFType = FDFApp.FDFDoc_Class.FDFType

Public Class Job12_EncryptionTests

    <Fact>
    Public Sub EncryptsTheSavedDataAndDecryptsItBack()
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "Ann", False, True)
        ' The plain XFDF text is the reference that every decryption must reproduce.
        Dim plain = doc.FDFSavetoStr(FDFType.XFDF, True)

        ' The same key string encrypts and decrypts, and the ciphertext must not show "Ann".
        Dim sealed = doc.FDFEncryptData2Byte(FDFType.XFDF, "grain-key")
        Assert.DoesNotContain("Ann", System.Text.Encoding.UTF8.GetString(sealed))
        Assert.Equal(plain, doc.FDFDecryptData2String(sealed, "grain-key"))

        Dim path = TestForms.TempPath(".enc")
        Assert.True(doc.FDFEncryptData2File(path, FDFType.XFDF, "grain-key"))
        ' File route: the data is encrypted to a path, then decrypted from that path into bytes.
        Assert.Equal(plain, System.Text.Encoding.UTF8.GetString(doc.FDFDecryptData2Bytes(path, "grain-key")))
        Dim outPath = TestForms.TempPath(".xfdf")
        ' The in-memory ciphertext is decrypted straight to a file.
        Assert.True(doc.FDFDecryptData2File(outPath, sealed, "grain-key"))
        Assert.Equal(plain, File.ReadAllText(outPath))

        ' A wrong key is not recorded: it throws to the caller.
        Assert.ThrowsAny(Of System.Security.Cryptography.CryptographicException)(Function() doc.FDFDecryptData2Bytes(sealed, "other-key"))
    End Sub

End Class
