' Stand-in for Windows Script Host's WScript.Shell, which is not to be had here: RegRead and
' RegWrite hand on to Microsoft.Win32.Registry (Mono keeps it in a file store under the user's home).
Imports Microsoft.Win32

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell

        ''' <summary>Name is the key's path, a backslash, then the value's name.</summary>
        Public Function RegRead(ByVal Name As String) As Object
            Dim cut = Name.LastIndexOf("\"c)
            Return Registry.GetValue(Name.Substring(0, cut), Name.Substring(cut + 1), Nothing)
        End Function

        Public Sub RegWrite(ByVal Name As String, ByVal Value As Object, ByVal Type As String)
            Dim cut = Name.LastIndexOf("\"c)
            Registry.SetValue(Name.Substring(0, cut), Name.Substring(cut + 1), Value,
                              If(Type = "REG_DWORD", RegistryValueKind.DWord, RegistryValueKind.String))
        End Sub

    End Class

End Namespace
