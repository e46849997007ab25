Imports Xunit

Public Class UtilsTests
    <Fact>
    Public Sub LivewireNumberAndAddressAreInverse()
        Assert.Equal("239.192.1.44", Common.ToLivewireAddress(300).ToString)
        Assert.Equal(300, Utils.get_livewirenumber("239.192.1.44"))
    End Sub
End Class
