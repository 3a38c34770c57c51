Imports VALNEVIA
Imports Xunit

Public Class SettingsTests

    <Fact>
    Public Sub SecretEncodingGoesBothWays()
        ' Each character is XORed with the key (starting at its second character) and written as a
        ' dotted list of codes: "a" Xor "Q" = 48, "b" Xor "T" = 54.
        Assert.Equal("48.54", hsCommon.CryptVBS("ab", "MQTT"))
        Assert.Equal("ab", hsCommon.DeCryptVBS("48.54", "MQTT"))
        Assert.Equal("p@ss:word/ü", hsCommon.DeCryptVBS(hsCommon.CryptVBS("p@ss:word/ü", "HTTP"), "HTTP"))
        Assert.Equal("", hsCommon.CryptVBS("", "MQTT"))
    End Sub

End Class
