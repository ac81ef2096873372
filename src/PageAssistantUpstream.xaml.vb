' Lets the user edit an assistant API address, key and model, storing them in Settings whenever a
' box loses focus and before each button action. Each of the two buttons starts a background
' thread: one calls ApplyDefaultUpstreamToDsh, the other sends a GET to the models endpoint and
' passes the distinct ids it finds to a picker dialog on the UI thread. A button is disabled while
' its job runs and re-enabled in a Finally block through RunInUi, so it comes back even when the
' job fails. Failures are logged and also shown as a red hint.
Imports System.Threading
Imports System.Net.Http
Imports MeloongCore
Imports Newtonsoft.Json.Linq
Public Class PageAssistantUpstream
    Inherits MyPageRight

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PageAssistantUpstream_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        TextApiUrl.Text = Settings.Get(Of String)("AssistantApiUrl", Nothing)
        ' Only the key is coalesced to an empty string before it reaches the box.
        TextApiKey.Password = If(Settings.Get(Of String)("AssistantApiKey", Nothing), "")
        TextModel.Text = Settings.Get(Of String)("AssistantModel", Nothing)
    End Sub

    ''' <summary>
    ''' All three values are trimmed and saved together, whichever box lost focus.
    ''' </summary>
    Private Sub SaveConfig() Handles TextApiUrl.LostFocus, TextApiKey.LostFocus, TextModel.LostFocus
        Settings.Set("AssistantApiUrl", TextApiUrl.Text.Trim, Nothing)
        Settings.Set("AssistantApiKey", TextApiKey.Password.Trim, Nothing)
        Settings.Set("AssistantModel", TextModel.Text.Trim, Nothing)
    End Sub

    Private Sub BtnApply_Click(sender As Object, e As EventArgs) Handles BtnApply.Click
        ' Saving first means the stored settings match the boxes before the job starts.
        SaveConfig()
        BtnApply.IsEnabled = False
        Hint("正在写入 dsh 默认上游……", HintType.Blue, False)
        RunInNewThread(
            Sub()
                Try
                    ApplyDefaultUpstreamToDsh()
                    RunInUi(Sub() Hint("已写入 dsh 默认上游，新建实例将自动使用该配置。", HintType.Green, True), False)
                Catch ex As Exception
                    Logger.Warn(ex, "写入 dsh 默认上游失败", LogBehavior.ToastIfDebug)
                    RunInUi(Sub() Hint("写入失败：" & ex.Message, HintType.Red, True), False)
                Finally
                    RunInUi(Sub() BtnApply.IsEnabled = True, False)
                End Try
            End Sub, "写入 dsh 默认上游", ThreadPriority.Normal)
    End Sub

    Private Sub BtnFetchModels_Click(sender As Object, e As EventArgs) Handles BtnFetchModels.Click
        SaveConfig()
        Dim Url = GetAssistantApiUrl()
        ' A blank address stops here, with no thread started and the button still enabled.
        If String.IsNullOrWhiteSpace(Url) Then
            Hint("请先填写 API 地址。", HintType.Red, True)
            Exit Sub
        End If

        BtnFetchModels.IsEnabled = False
        Hint("正在拉取模型列表……", HintType.Blue, False)
        RunInNewThread(
            Sub()
                Try
                    Dim Headers As String(,) = {{"Authorization", "Bearer " & GetAssistantApiKey()}}
                    ' The suffix is appended as is, so an address ending in /v1 requests
                    ' /v1/models.
                    Dim Response = NetRequestByClient(Url & "/models", HttpMethod.Get, Nothing, Nothing, "application/json", 30000, Headers, False, Nothing, False, True)
                    ' A response without a "data" array leaves Data as Nothing and falls through
                    ' to the empty-list error below.
                    Dim Data = TryCast(JObject.Parse(Response)("data"), JArray)
                    Dim Ids As New List(Of String)
                    If Data IsNot Nothing Then
                        For Each Item As JToken In Data
                            Dim Id As String = Item("id")?.ToString
                            If Not String.IsNullOrWhiteSpace(Id) AndAlso Not Ids.Contains(Id) Then Ids.Add(Id)
                        Next
                    End If
                    ' Throwing here reuses the Catch path, so an empty list shows the same red
                    ' hint as a network failure.
                    If Ids.Count = 0 Then Throw New Exception("接口未返回任何模型，请确认地址与 Key 是否正确。")
                    Ids.Sort(StringComparer.OrdinalIgnoreCase)
                    RunInUi(Sub() ShowModelPicker(Ids), False)
                Catch ex As Exception
                    Logger.Warn(ex, "拉取模型列表失败", LogBehavior.ToastIfDebug)
                    RunInUi(Sub() Hint("拉取模型列表失败：" & ex.Message, HintType.Red, True), False)
                Finally
                    RunInUi(Sub() BtnFetchModels.IsEnabled = True, False)
                End Try
            End Sub, "拉取模型列表", ThreadPriority.Normal)
    End Sub

    Private Sub ShowModelPicker(Ids As List(Of String))
        Try
            Dim Current = TextModel.Text.Trim
            Dim MyRadios As New List(Of IMyRadio)
            For Each Id As String In Ids
                ' Only an exact, case-sensitive match with the current model is pre-checked.
                MyRadios.Add(New MyRadioBox With {.Text = Id, .Checked = (Id = Current)})
            Next
            Dim Result = MyMsgBoxSelect(MyRadios, $"选择模型（共 {Ids.Count} 个）", "使用", "取消", False)
            If Result Is Nothing Then Exit Sub
            ' A Nothing result, or an index outside Ids, leaves the model unchanged.
            If Result.Value < 0 OrElse Result.Value >= Ids.Count Then Exit Sub
            TextModel.Text = Ids(Result.Value)
            ' Setting Text in code raises no LostFocus, so the choice is saved explicitly.
            SaveConfig()
            Hint($"已选择模型 {TextModel.Text}", HintType.Green, True)
        Catch ex As Exception
            Logger.Warn(ex, "显示模型选择框失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

End Class
