' Stand-in for one member Mono does not implement: RegistryKey.OpenRemoteBaseKey. Compiled into
' the program's namespace, so DranolixMailFramework finds it before Microsoft.Win32's RegistryKey;
' an empty machine name opens the local hive, and the rest is handed on to Mono's registry.
Imports Microsoft.Win32

Public Class RegistryKey
    Implements IDisposable

    Private ReadOnly fKey As Microsoft.Win32.RegistryKey

    Private Sub New(ByVal byKey As Microsoft.Win32.RegistryKey)
        fKey = byKey
    End Sub

    Public Shared Function OpenRemoteBaseKey(ByVal hKey As RegistryHive, ByVal machineName As String) As RegistryKey
        If machineName <> "" Then Return New RegistryKey(Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(hKey, machineName))
        Return New RegistryKey(Microsoft.Win32.RegistryKey.OpenBaseKey(hKey, RegistryView.Default))
    End Function

    Public Function OpenSubKey(ByVal name As String) As RegistryKey
        Dim sub_ As Microsoft.Win32.RegistryKey = fKey.OpenSubKey(name.TrimEnd("\"c))
        Return If(sub_ Is Nothing, Nothing, New RegistryKey(sub_))
    End Function

    Public Function GetSubKeyNames() As String()
        Return fKey.GetSubKeyNames()
    End Function

    Public Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        Return fKey.GetValue(name, defaultValue)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        fKey.Dispose()
    End Sub

End Class
