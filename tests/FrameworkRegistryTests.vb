Imports Microsoft.Win32

Public Class FrameworkRegistryTests

    Private Const NDP As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP"

    Private Function Ler() As String()
        Return {DranolixMailFramework.RetornaFrameWork(), DranolixMailFramework.FrameWork_45_Instalado().ToString()}
    End Function

    <Fact>
    Public Sub ReadsTheFrameworkSetupKeys()
        Registry.LocalMachine.DeleteSubKeyTree(NDP, False)
        Try
            ' Only an older framework, found under NDP with its service pack.
            Registry.LocalMachine.CreateSubKey(NDP & "\v3.5").SetValue("SP", 1)
            Assert.Equal({"3.5.1", "False"}, Ler())

            ' A language subkey of v4\Client whose CLIENT subkey has a Release gives its Version.
            Dim cliente = Registry.LocalMachine.CreateSubKey(NDP & "\v4\Client\1046\CLIENT")
            cliente.SetValue("Version", "4.8.03761")
            cliente.SetValue("Release", 528040)
            Assert.Equal({"4.8.03761", "True"}, Ler())

            ' A Version on the language subkey itself wins over its CLIENT subkey.
            Registry.LocalMachine.OpenSubKey(NDP & "\v4\Client\1046", True).SetValue("Version", "4.0.30319")
            Assert.Equal({"4.0.30319", "False"}, Ler())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(NDP, False)
        End Try
    End Sub

End Class
