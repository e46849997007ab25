Imports Xunit

Public Class UtilsTests
    <Fact>
    Public Sub LivewireNumberAndAddressAreInverse()
        Assert.Equal("239.192.1.44", Common.ToLivewireAddress(300).ToString)
        Assert.Equal(300, Utils.get_livewirenumber("239.192.1.44"))
    End Sub

    <Fact>
    Public Sub LivewireValuesAreReadMostSignificantFirst()
        Assert.Equal("239.192.0.7", Common.GetIp(&HEFC00007).ToString)
        Assert.Equal("Mic", Common.GetString(New Byte() {77, 105, 99, 0, 0}))
    End Sub
End Class
