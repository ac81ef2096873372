''' <summary>
''' 设置页内存计算读取的实例信息（PageSetupLaunch.GetRam）。dsh 没有 Mod 或 OptiFine，
''' 因此没有选中的实例（DshInstanceSelected 为 Nothing），内存按自动档位计算。
''' </summary>
Public Module ModDshInstance

    Public Class DshInstance
        ''' <summary>Whether Load has run.</summary>
        Public IsLoaded As Boolean = False
        ''' <summary>Whether the instance loads mods from PathIndie\mods.</summary>
        Public Modable As Boolean = False
        ''' <summary>The instance's own folder, ending in "\".</summary>
        Public PathIndie As String = ""
        Public Version As New DshInstanceVersion

        Public Sub Load()
            IsLoaded = True
        End Sub
    End Class

    Public Class DshInstanceVersion
        Public HasOptiFine As Boolean = False
    End Class

    ''' <summary>The selected instance; Nothing in dsh.</summary>
    Public DshInstanceSelected As DshInstance = Nothing

End Module
