' Checks whether an endpoint URL is the official DeepSeek API host, and fetches and formats that
' account's balance. FetchDeepSeekBalance sends an authenticated GET and hands the body to
' ParseDeepSeekBalance. ParseDeepSeekBalance formats each currency entry through Money into one
' BalanceSnapshot. Malformed data raises FormatException instead of yielding a partial snapshot.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Module ModDeepSeekBalance

    Public Function IsOfficialDeepSeek(Url As String) As Boolean
        Dim Parsed As Uri = Nothing
        If Not Uri.TryCreate(Url, UriKind.Absolute, Parsed) Then Return False

        ' Only a bare https host on the default port passes. The path is compared after trailing
        ' slashes are trimmed, so "/v1/" gives "/v1" and the root "/" gives "", and both are
        ' accepted.
        Return Parsed.Scheme = "https" AndAlso
               Parsed.Host.Equals("api.deepseek.com", StringComparison.OrdinalIgnoreCase) AndAlso
               Parsed.IsDefaultPort AndAlso
               Parsed.UserInfo = "" AndAlso
               Parsed.Query = "" AndAlso
               Parsed.Fragment = "" AndAlso
               {"", "/v1", "/anthropic"}.Contains(Parsed.AbsolutePath.TrimEnd("/"c))
    End Function

    Public Class BalanceSnapshot
        Public Amount As String
        Public Detail As String
        Public Available As Boolean
    End Class

    Private Function Money(Value As JToken) As String
        Dim Number As Decimal
        If Value Is Nothing OrElse Not Decimal.TryParse(Value.ToString, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, Number) Then
            Throw New FormatException("余额数据格式异常")
        End If
        ' Keeps two to six decimals: 12.5 becomes "12.50" and 3.1234567 becomes "3.123457".
        Return Number.ToString("0.00####", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function ParseDeepSeekBalance(Json As String) As BalanceSnapshot
        Dim Root = JObject.Parse(Json)
        Dim Infos = TryCast(Root("balance_infos"), JArray)
        ' A missing or empty balance_infos array, or an is_available that is not a JSON boolean,
        ' rejects the whole response.
        If Infos Is Nothing OrElse Infos.Count = 0 OrElse Root("is_available") Is Nothing OrElse Root("is_available").Type <> JTokenType.Boolean Then
            Throw New FormatException("未返回余额数据")
        End If

        Dim Amounts As New List(Of String)
        Dim Details As New List(Of String)
        For Each Info In Infos
            Dim Currency = Info("currency")?.ToString
            If Currency <> "CNY" AndAlso Currency <> "USD" Then Throw New FormatException("未知币种")
            ' Any other currency aborts parsing. A CNY and a USD entry give Amount "¥ 10.00  /  $
            ' 1.50" and one Detail line per currency.
            Dim Prefix = If(Currency = "CNY", "¥ ", "$ ")
            Amounts.Add(Prefix & Money(Info("total_balance")))
            Details.Add(Currency & " · 赠金 " & Money(Info("granted_balance")) & " · 充值 " & Money(Info("topped_up_balance")))
        Next

        Return New BalanceSnapshot With {
            .Amount = String.Join("  /  ", Amounts),
            .Detail = String.Join(vbLf, Details),
            .Available = CBool(Root("is_available"))
        }
    End Function

    Public Function FetchDeepSeekBalance(Key As String) As BalanceSnapshot
        Dim Request = DirectCast(WebRequest.Create("https://api.deepseek.com/user/balance"), HttpWebRequest)
        Request.Method = "GET"
        Request.Accept = "application/json"
        Request.Headers(HttpRequestHeader.Authorization) = "Bearer " & Key
        ' With redirects off, a 3xx reply is returned as the response itself and then fails the OK
        ' check below.
        Request.AllowAutoRedirect = False
        Request.Timeout = 12000
        Request.ReadWriteTimeout = 12000
        Dim Addr = ModProxy.ResolveNetProxyAddress()
        ' An empty address sets Proxy to Nothing, so the request goes out directly.
        Request.Proxy = If(Addr = "", Nothing, New WebProxy(Addr))

        Using Response = DirectCast(Request.GetResponse(), HttpWebResponse)
            If Response.StatusCode <> HttpStatusCode.OK Then Throw New Exception("余额查询未成功")
            Using Reader As New StreamReader(Response.GetResponseStream)
                Return ParseDeepSeekBalance(Reader.ReadToEnd())
            End Using
        End Using
    End Function

End Module
