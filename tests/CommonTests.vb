Imports OM.OMCommon

Public Class CommonTests
    <Fact>
    Public Sub APacketUnpacksOnlyWithItsOwnKeyAndUntouched()
        ' Sample data led by char 18; any bytes would do.
        Dim data() As Byte = OM.OMCommon.Func.StringToBytes(ChrW(18) & "KEY^127.0.0.1:14101")
        Dim packed() As Byte = New Packet("id", "key").Pack(data)
        ' The same id and key rebuild the same key stream, so Pack followed by UnPack returns the
        ' data.
        Assert.Equal(data, New Packet("id", "key").UnPack(packed))
        Assert.NotEqual(data, New Packet("id", "other").UnPack(packed))
        ' Flipping one bit of a data byte changes the byte sum by one, so the check byte no longer
        ' matches and UnPack returns a single byte.
        packed(3) = packed(3) Xor CByte(1)
        Assert.Single(New Packet("id", "key").UnPack(packed))
    End Sub

    <Fact>
    Public Sub SettingsDecryptOnlyWithTheirKeyAndEmptyStaysEmpty()
        Dim secret As String = LinkServerManager.modSettingEnc.EncryptStr("Acme Ltd", "OM")
        Assert.NotEqual("Acme Ltd", secret)
        Assert.Equal("Acme Ltd", LinkServerManager.modSettingEnc.DecryptStr(secret, "OM"))
        Dim other As String = Nothing
        Try
            ' A wrong key may throw CryptographicException or yield other text; either way the
            ' assertion below passes.
            other = LinkServerManager.modSettingEnc.DecryptStr(secret, "XX")
        Catch ex As Security.Cryptography.CryptographicException
        End Try
        Assert.NotEqual("Acme Ltd", other)
        Assert.Equal("", LinkServerManager.modSettingEnc.EncryptStr("", "OM"))
        Assert.Equal("", LinkServerManager.modSettingEnc.DecryptStr("", "OM"))
    End Sub
End Class
