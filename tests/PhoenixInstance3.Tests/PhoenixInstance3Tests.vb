Imports PhoenixInstance3
Imports PhoenixLibrary
Imports Xunit

Public Class PhoenixInstance3Tests

    <Fact>
    Public Sub LicenceRefusesThePlaceholderKey()
        ' The constructor fails with the licence message even when given an empty server list.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New IceLink3Instance(New WebRTCServerProviderImpl({}), True, "VP8", False))
        Assert.Equal("Invalid license key.", ex.Message)
    End Sub

End Class
