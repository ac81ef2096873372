Imports System.Windows.Media.Imaging
Imports MeloongCore

''' <summary>An Image whose Source is a URL or file path; a source that fails to load leaves it blank.</summary>
Public Class MyImage
    Inherits Image

    Private _Source As String = ""
    Public Shadows Property Source As String
        Get
            Return _Source
        End Get
        Set(value As String)
            _Source = If(value, "")
            Try
                If _Source = "" Then
                    MyBase.Source = Nothing
                Else
                    ' BitmapImage downloads http(s) sources by itself, without blocking the UI thread.
                    MyBase.Source = New BitmapImage(New Uri(_Source, UriKind.RelativeOrAbsolute))
                End If
            Catch ex As Exception
                Logger.Warn(ex, "加载图片失败：" & _Source)
                MyBase.Source = Nothing
            End Try
        End Set
    End Property
End Class
