Imports System.Globalization
Imports System.Windows.Data

''' <summary>Shows a HarnessWatcher in the orb's instance picker by its instance name.</summary>
Public Class OrbInstanceNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim Watcher = TryCast(value, ModHarness.HarnessWatcher)
        If Watcher Is Nothing Then Return If(value?.ToString(), "")
        Return If(String.IsNullOrWhiteSpace(Watcher.InstanceName), "未命名实例", Watcher.InstanceName)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
