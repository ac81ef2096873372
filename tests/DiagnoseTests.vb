Imports System.IO.Compression
Imports MeloongCore

''' <summary>
''' Shares the "Settings" collection with AssistantTests, so xUnit runs them one at a time over the
''' same settings file.
''' </summary>
<Collection("Settings")>
Public Class DiagnoseTests
    Private Shared Function ReadEntry(Zip As ZipArchive, Name As String) As String
        ' GetEntry returns Nothing for a missing entry, so a missing file fails the test with an
        ' exception.
        Using Reader As New StreamReader(Zip.GetEntry(Name).Open())
            Return Reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub ExportPackHoldsLogTailAndSettingsWithSecretsMasked()
        ' A unique mark keeps log lines from other tests out of the assertions.
        Dim Mark = Guid.NewGuid().ToString("N")
        Logger.Info($"{Mark} first")
        ' "first" is followed by 2001 more lines of this test, so it falls outside the last 2000
        ' lines while "filler 2000" stays inside.
        For i = 1 To 2000
            Logger.Info($"{Mark} filler {i}")
        Next
        ' One line holding each secret form the export masks: a query token, a bearer token, an
        ' sk- key, a JSON password and api_key, and a key=value secret.
        Logger.Info($"{Mark} GET http://127.0.0.1:1/x?token=tok123&a=1 Authorization: Bearer abc.def key sk-abcdef123456 {{""password"": ""hunter2"", ""api_key"": ""k1""}} secret=zq9s3")
        Settings.Set("AssistantApiKey", "sk-settingkey123")
        Settings.Set("AssistantApiUrl", "http://127.0.0.1:1/v1?token=urltoken")

        ' A fresh folder, so the first export does not meet an existing pack.
        Dim OutPath = Path.Combine(TestEnv.NewFolder(), "diag.zip")
        ModDiagnose.ExportDiagnosePack(OutPath)
        Using Zip = ZipFile.OpenRead(OutPath)
            Dim Log = ReadEntry(Zip, "logs/Log1.txt")
            ' Only the last 2000 lines are kept.
            Assert.DoesNotContain($"{Mark} first", Log)
            Assert.Contains($"{Mark} filler 2000", Log)
            Assert.Contains("?token=***", Log)
            Assert.Contains("Bearer ***", Log)
            Assert.Contains("sk-***", Log)
            Assert.Contains("""password"": ""***""", Log)
            Assert.Contains("""api_key"": ""***""", Log)
            Assert.Contains("secret=***", Log)
            For Each Secret In {"tok123", "abc.def", "sk-abcdef123456", "hunter2", """k1""", "zq9s3"}
                Assert.DoesNotContain(Secret, Log)
            Next

            Dim SettingsText = ReadEntry(Zip, "settings.txt")
            Assert.Contains("AssistantApiKey = ***", SettingsText)
            Assert.Contains("AssistantApiUrl = http://127.0.0.1:1/v1?token=***", SettingsText)
            Assert.DoesNotContain("settingkey", SettingsText)
            Assert.Contains("运行模式", ReadEntry(Zip, "environment.txt"))
        End Using
        ' An existing pack is never overwritten.
        Assert.ThrowsAny(Of IOException)(Sub() ModDiagnose.ExportDiagnosePack(OutPath))
    End Sub
End Class
