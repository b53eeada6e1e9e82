Public Class ModuleTests

    <Fact>
    Public Sub IP2DecimalMapsIPv4AndReadsIPv6()
        Assert.Equal("281470816487432", HexaDB.IP2Decimal("8.8.8.8"))
        Assert.Equal("42540766411282592856903984951653826561", HexaDB.IP2Decimal("2001:db8::1"))
        Assert.Equal("0", HexaDB.IP2Decimal("not an address"))
    End Sub

End Class
