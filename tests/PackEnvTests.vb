Public Class PackEnvTests
    <Fact>
    Public Sub ValidateRefusesBadLinesAndWriteReadRoundTrips()
        Assert.Contains("第 2 行", ModPackEnv.ValidatePackEnvText("A=1" & vbLf & "no equals sign"))
        Assert.Contains("不合法", ModPackEnv.ValidatePackEnvText("1BAD=x"))
        ' The bash loader drops a name with spaces around it, so the editor refuses it too.
        Assert.Contains("不合法", ModPackEnv.ValidatePackEnvText("  A = 1"))
        Assert.Contains("重复", ModPackEnv.ValidatePackEnvText("A=1" & vbLf & "A=2"))

        Dim Profile = TestEnv.NewProfile()
        Dim Text = "# comment" & vbCrLf & "API_BASE=http://127.0.0.1:1/v1" & vbCrLf & "TOKEN=a=b"
        Assert.Equal("", ModPackEnv.ValidatePackEnvText(Text))
        ModPackEnv.WritePackEnv(Profile, Text)
        Dim Read = ModPackEnv.ReadPackEnv(Profile)
        Assert.Equal(2, Read.Count)
        Assert.Equal("http://127.0.0.1:1/v1", Read("API_BASE"))
        Assert.Equal("a=b", Read("TOKEN"))
        Assert.StartsWith("/tmp/dshl-test-home", ModPackEnv.PackEnvFileForAccess(Profile))

        ' An empty text removes the file again.
        ModPackEnv.WritePackEnv(Profile, "")
        Assert.Empty(ModPackEnv.ReadPackEnv(Profile))
    End Sub
End Class
