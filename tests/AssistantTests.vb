Imports Newtonsoft.Json.Linq

''' <summary>The assistant's turn through the upstream on 127.0.0.1, and the balance reply of the official upstream.</summary>
<Collection("Settings")>
Public Class AssistantTests

    ''' <summary>
    ''' In the "Settings" collection because it writes the shared settings file. With
    ''' AssistantPermissionMode "2" it expects the shell call to be refused and instance_info to
    ''' run.
    ''' </summary>
    <Fact>
    Public Async Function ReadOnlyModeRefusesChangeToolsAndRunsReadTools() As Task
        ' The first answer asks for a change tool and a read tool; the second, seeing their results, ends the turn.
        Dim Calls = New JArray(
            New JObject From {{"id", "c-shell"}, {"type", "function"}, {"function", New JObject From {{"name", "shell"}, {"arguments", "{""command"":""where node""}"}}}},
            New JObject From {{"id", "c-info"}, {"type", "function"}, {"function", New JObject From {{"name", "instance_info"}, {"arguments", "{}"}}}})
        Using Server As New LocalServer(
            Function(Target, Body)
                ' The reply depends on the request body. Once the body carries a message with role
                ' "tool", the server ends the turn with "好"; otherwise it asks for both tool
                ' calls, so the turn takes exactly two requests.
                Dim Message = If(Body.Contains("""role"":""tool"""),
                    New JObject From {{"role", "assistant"}, {"content", "好"}},
                    New JObject From {{"role", "assistant"}, {"content", ""}, {"tool_calls", Calls}})
                Return (200, (New JObject From {{"choices", New JArray(New JObject From {{"message", Message}})}}).ToString())
            End Function)
            Try
                Settings.Set("AssistantApiUrl", $"http://127.0.0.1:{Server.Port}/v1")
                Settings.Set("AssistantApiKey", "sk-test-key")
                Settings.Set("AssistantPermissionMode", "2")
                ModCassie.ClearCassie()
                Await ModCassie.SendCassieAsync("看看实例")

                ' Tool results keyed by tool_call_id. ToDictionary throws on a repeated id, so
                ' each call must get exactly one result.
                Dim Results = ModCassie.CassieSnapshot().Where(Function(m) CStr(m("role")) = "tool").ToDictionary(Function(m) CStr(m("tool_call_id")), Function(m) CStr(m("content")))
                Assert.Equal("自动分析只允许读取实例与会话，不能执行此变更工具。", Results("c-shell"))
                Assert.Contains("实例记录", Results("c-info"))
                Assert.Equal("好", CStr(ModCassie.CassieSnapshot().Last()("content")))
                Assert.Equal(2, Server.Requests.Count)
            Finally
                ' Reset, not Set, removes the keys from the file, so later tests read the defaults
                ' again.
                For Each Key In {"AssistantApiUrl", "AssistantApiKey", "AssistantPermissionMode"}
                    Settings.Reset(Key)
                Next
            End Try
        End Using
    End Function

    <Fact>
    Public Sub DeepSeekBalanceReadsEachCurrencyAndRefusesAnEmptyReply()
        Dim Balance = ModDeepSeekBalance.ParseDeepSeekBalance("{""is_available"":true,""balance_infos"":[" &
            "{""currency"":""CNY"",""total_balance"":""10"",""granted_balance"":""2.5"",""topped_up_balance"":""7.5""}," &
            "{""currency"":""USD"",""total_balance"":""1.23456789"",""granted_balance"":""0"",""topped_up_balance"":""1.23456789""}]}")
        ' Each currency's total with its symbol, joined by "  /  ": CNY "10" becomes 10.00, and
        ' USD "1.23456789" is shown as 1.234568.
        Assert.Equal("¥ 10.00  /  $ 1.234568", Balance.Amount)
        ' One detail line per currency, joined by LF, with the granted and topped-up amounts in
        ' the same precision as the totals.
        Assert.Equal("CNY · 赠金 2.50 · 充值 7.50" & vbLf & "USD · 赠金 0.00 · 充值 1.234568", Balance.Detail)
        Assert.True(Balance.Available)

        ' An empty balance_infos list is refused even though the reply is valid JSON.
        Dim Empty = Assert.Throws(Of FormatException)(Function() ModDeepSeekBalance.ParseDeepSeekBalance("{""is_available"":false,""balance_infos"":[]}"))
        Assert.Equal("未返回余额数据", Empty.Message)
    End Sub
End Class
