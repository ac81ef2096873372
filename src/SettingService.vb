Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports MeloongCore

''' <summary>
''' 把页面上有名字的控件与设置项绑定：RefreshSettings 把存储的值填入控件，之后用户的修改写回设置。
''' 控件名去掉种类前缀（Check/Combo/Text/Slider/Radio，单选框再去掉末尾的序号）后，
''' 加上页面的设置前缀就是设置项（启动设置页：ComboArgumentIndieV2 → LaunchArgumentIndieV2，
''' RadioRamType0/1 → LaunchRamType 的值 0/1）；名字不合此规律的控件在 NamedKeys 中列出。
''' 只绑定设置中存在的项。
''' </summary>
Public Module SettingService

    ''' <summary>名字不合页面规律的控件及其设置项。</summary>
    Private ReadOnly NamedKeys As New Dictionary(Of String, String) From {
        {"CheckOrb", "UiOrbEnabled"},
        {"CheckMobile", "MobileServerEnabled"},
        {"CheckFrpAuto", "FrpAutoConnect"},
        {"ComboPermission", "AssistantPermissionMode"},
        {"ComboDshNpmRegistry", "DshNpmRegistry"},
        {"ComboGithubAccel", "HarnessGithubAccel"},
        {"TextGithubAccelCustom", "HarnessGithubAccelCustom"},
        {"ComboDshOpenMode", "DshOpenMode"},
        {"CheckTrayIcon", "UiTrayIcon"},
        {"ComboCustomType", "UiCustomType"},
        {"TextCustomNet", "UiCustomNet"},
        {"TextUpdateRepository", "LauncherUpdateRepository"}}

    ''' <summary>设置项写入后需要刷新的界面。</summary>
    Private ReadOnly AfterStore As New Dictionary(Of String, Action) From {
        {"LaunchRamType", Sub() PageSetupLaunch.UpdateRamType()},
        {"UiTrayIcon", Sub() If IsTrayEnabled() Then TrayShow() Else TrayHide()},
        {"UiCustomType", Sub() FrmLaunchRight?.ForceRefresh()}}

    ''' <summary>
    ''' Only the launch settings page has a prefix; on any other page, only controls listed in
    ''' NamedKeys bind.
    ''' </summary>
    Private Function PagePrefix(Page As FrameworkElement) As String
        If TypeOf Page Is PageSetupLaunch Then Return "Launch"
        Return Nothing
    End Function

    ''' <summary>
    ''' The middle group is lazy, so trailing digits go to group 3: ComboArgumentIndieV2 gives
    ''' "ArgumentIndieV" and "2", RadioRamType1 gives "RamType" and "1".
    ''' </summary>
    Private ReadOnly NameRule As New Regex("^(Check|Combo|Text|Slider|Radio)([A-Za-z][A-Za-z0-9]*?)(\d*)$")

    ''' <summary>控件对应的设置项；不绑定时返回 Nothing。单选框的序号由 RadioIndex 传出。</summary>
    Private Function KeyOf(Page As FrameworkElement, Control As FrameworkElement, ByRef RadioIndex As Integer) As String
        ' Stays -1 for every control except a bound radio box.
        RadioIndex = -1
        If String.IsNullOrEmpty(Control.Name) Then Return Nothing
        If Not (TypeOf Control Is MyCheckBox OrElse TypeOf Control Is MyComboBox OrElse TypeOf Control Is MyTextBox OrElse
                TypeOf Control Is MySlider OrElse TypeOf Control Is MyRadioBox) Then Return Nothing
        Dim Key As String = Nothing
        ' NamedKeys are checked before the page prefix, so these controls bind on any page, still
        ' only when the key has a default.
        If NamedKeys.TryGetValue(Control.Name, Key) Then Return If(HasKey(Key), Key, Nothing)
        Dim Prefix = PagePrefix(Page)
        If Prefix Is Nothing Then Return Nothing
        Dim Match = NameRule.Match(Control.Name)
        If Not Match.Success Then Return Nothing
        If TypeOf Control Is MyRadioBox Then
            ' A radio box without a trailing number is not bound.
            If Match.Groups(3).Value = "" Then Return Nothing
            RadioIndex = CInt(Match.Groups(3).Value)
            Key = Prefix & Match.Groups(2).Value
        Else
            ' Non-radio controls get their digits back, e.g. Launch + "ArgumentIndieV" + "2" =
            ' LaunchArgumentIndieV2.
            Key = Prefix & Match.Groups(2).Value & Match.Groups(3).Value
        End If
        Return If(HasKey(Key), Key, Nothing)
    End Function

    ''' <summary>设置中存在的项都有默认值。</summary>
    Private Function HasKey(Key As String) As Boolean
        ' A key whose default is Nothing counts as absent and is never bound.
        Return Settings.GetDefault(Key) IsNot Nothing
    End Function

    ''' <summary>页面里所有有名字的元素（沿逻辑树）。</summary>
    Private Iterator Function NamedElements(Root As DependencyObject) As IEnumerable(Of FrameworkElement)
        ' Depth-first: each named element is yielded before its descendants; children that are not
        ' FrameworkElements are skipped together with their subtrees.
        For Each Child In LogicalTreeHelper.GetChildren(Root)
            Dim Element = TryCast(Child, FrameworkElement)
            If Element Is Nothing Then Continue For
            If Not String.IsNullOrEmpty(Element.Name) Then Yield Element
            For Each Inner In NamedElements(Element)
                Yield Inner
            Next
        Next
    End Function

#Region "读取"

    ''' <summary>把存储的设置值填入页面上绑定的控件，并在首次调用时开始把用户的修改写回。</summary>
    Public Sub RefreshSettings(Page As FrameworkElement)
        ' Both counters are raised for the whole fill and lowered in Finally; while Loading is
        ' above zero, Store ignores change events raised by setting control values.
        AniControlEnabled += 1
        Loading += 1
        Try
            For Each Control In NamedElements(Page)
                Dim RadioIndex As Integer
                Dim Key = KeyOf(Page, Control, RadioIndex)
                If Key Is Nothing Then Continue For
                LoadControl(Control, Key, RadioIndex)
                ' Called on every refresh, but Hook attaches handlers only once per control.
                Hook(Control, Key, RadioIndex)
            Next
        Finally
            Loading -= 1
            AniControlEnabled -= 1
        End Try
    End Sub

    Private Sub LoadControl(Control As FrameworkElement, Key As String, RadioIndex As Integer)
        Select Case True
            Case TypeOf Control Is MyCheckBox
                DirectCast(Control, MyCheckBox).Checked = Settings.Get(Of Boolean)(Key, Nothing)
            Case TypeOf Control Is MyComboBox
                Dim Combo = DirectCast(Control, MyComboBox)
                ' Val reads a leading number, and text without one gives 0; an index outside the
                ' items, e.g. "3" with two items, clears the selection.
                Dim Index = CInt(Val(Settings.Get(Of String)(Key, Nothing)))
                Combo.SelectedIndex = If(Index >= 0 AndAlso Index < Combo.Items.Count, Index, -1)
            Case TypeOf Control Is MyTextBox
                DirectCast(Control, MyTextBox).Text = Settings.Get(Of String)(Key, Nothing)
            Case TypeOf Control Is MySlider
                DirectCast(Control, MySlider).Value = Settings.Get(Of Integer)(Key, Nothing)
            Case TypeOf Control Is MyRadioBox
                ' Only the radio whose index equals the stored value is set here; the others are
                ' not touched.
                If Settings.Get(Of Integer)(Key, Nothing) = RadioIndex Then DirectCast(Control, MyRadioBox).Checked = True
        End Select
    End Sub

#End Region

#Region "写回"

    ''' <summary>RefreshSettings 正在填值时不写回。</summary>
    Private Loading As Integer = 0
    ''' <summary>已挂上写回处理的控件（每个控件只挂一次）。</summary>
    Private ReadOnly Hooked As New ConditionalWeakTable(Of FrameworkElement, String)

    Private Sub Hook(Control As FrameworkElement, Key As String, RadioIndex As Integer)
        Dim Existing As String = Nothing
        ' A ConditionalWeakTable holds controls weakly, so a collected page drops its entries
        ' while a live control is never hooked twice.
        If Hooked.TryGetValue(Control, Existing) Then Return
        Hooked.Add(Control, Key)
        Select Case True
            Case TypeOf Control Is MyCheckBox
                Dim Check = DirectCast(Control, MyCheckBox)
                ' Only clicks are stored: code that sets Checked writes the setting itself.
                AddHandler Check.Change, Sub(sender As Object, User As Boolean)
                                             If User Then Store(Key, Check.Checked)
                                         End Sub
            Case TypeOf Control Is MyComboBox
                Dim Combo = DirectCast(Control, MyComboBox)
                AddHandler Combo.SelectionChanged, Sub()
                                                       ' No selection (-1), for example after an
                                                       ' out-of-range load, is not written.
                                                       If Combo.SelectedIndex < 0 Then Return
                                                       ' The stored type follows the default (String keys get "0", "1", ...).
                                                       Store(Key, If(TypeOf Settings.GetDefault(Key) Is String, CStr(Combo.SelectedIndex), CObj(Combo.SelectedIndex)))
                                                   End Sub
            Case TypeOf Control Is MyTextBox
                Dim Box = DirectCast(Control, MyTextBox)
                ' Raised only while the text passes the box's rules.
                AddHandler Box.ValidatedTextChanged, Sub() Store(Key, Box.Text)
            Case TypeOf Control Is MySlider
                Dim Slider = DirectCast(Control, MySlider)
                AddHandler Slider.Change, Sub() Store(Key, CInt(Slider.Value))
            Case TypeOf Control Is MyRadioBox
                Dim Radio = DirectCast(Control, MyRadioBox)
                ' Each radio stores its own index: RadioRamType1 writes 1 to LaunchRamType.
                AddHandler Radio.Check, Sub() Store(Key, RadioIndex)
        End Select
    End Sub

    Private Sub Store(Key As String, Value As Object)
        ' Drops writes raised while RefreshSettings is filling controls.
        If Loading > 0 Then Return
        Try
            Settings.Set(Key, Value, Nothing)
            Dim Refresh As Action = Nothing
            ' The follow-up refresh runs only after Set succeeds; a failure in either becomes a
            ' toast naming the key.
            If AfterStore.TryGetValue(Key, Refresh) Then Refresh()
        Catch ex As Exception
            Logger.Warn(ex, $"保存设置失败（{Key}）", LogBehavior.Toast)
        End Try
    End Sub

#End Region

#Region "重置"

    ''' <summary>把页面上绑定的设置项恢复为默认值（之后由页面调用 RefreshSettings 重新填入）。</summary>
    Public Sub ResetSettings(Page As FrameworkElement)
        ' A set, because radios of one group share a key and each key is reset once.
        Dim Keys As New HashSet(Of String)
        For Each Control In NamedElements(Page)
            Dim RadioIndex As Integer
            Dim Key = KeyOf(Page, Control, RadioIndex)
            If Key IsNot Nothing Then Keys.Add(Key)
        Next
        For Each Key In Keys
            ' Controls are not updated here; the page refreshes them afterwards.
            Settings.Reset(Key)
        Next
    End Sub

#End Region

End Module
