Imports Xunit
Public Class SmokeTest
    <Fact>
    Public Sub Smoke()
        Assert.Equal("SollaVo", New SollaVo.TimerService().ServiceName)
        Assert.NotNull(System.Data.Common.DbProviderFactories.GetFactory("Mono.Data.Sqlite"))
        SollaVo.SetConnectionString("/tmp")
        Assert.False(SollaVo.CheckWriteAble("/nix", ""))
        Assert.True(SollaVo.CheckWriteAble("/tmp", ""))
        SollaVo.MakeExtractDB("FSVWB", "/tmp", "x.fgd")
        Assert.True(IO.File.Exists("/tmp/x.fgd"))
    End Sub
End Class
