Imports Xunit

Public Class CrcTests

    <Fact>
    Public Sub CRC32FollowsTheCrc32RuleAndAFileThatCannotBeOpenedGivesNoChecksum()
        Dim calculator As New Crc
        ' CBF43926 is the well-known CRC-32 check value of the ASCII digits 123456789, given as
        ' eight upper-case hex digits.
        Assert.Equal("CBF43926", calculator.CRC32(Text.Encoding.ASCII.GetBytes("123456789")))
        Assert.Equal("00000000", calculator.CRC32(New Byte() {}))
        Assert.Equal("", calculator.CRC32File(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())))
    End Sub

End Class
