' Stand-in for the Interop Forms Toolkit (Microsoft.InteropFormTools), which no registry serves:
' only the members that the control calls.
Imports Microsoft.Win32

Namespace Microsoft.InteropFormTools

    Public NotInheritable Class ComRegistration

        ' What marks a type as an ActiveX control under HKEY_CLASSES_ROOT\CLSID\{its GUID}
        Public Shared Sub RegisterControl(ByVal t As Type)
            Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(ClassKey(t))
                key.SetValue("", t.FullName)
                key.CreateSubKey("Control").Close()
                key.CreateSubKey("Programmable").Close()
                Using server As RegistryKey = key.CreateSubKey("InprocServer32")
                    server.SetValue("", "mscoree.dll")
                    server.SetValue("Class", t.FullName)
                    server.SetValue("Assembly", t.Assembly.FullName)
                End Using
            End Using
        End Sub

        Public Shared Sub UnregisterControl(ByVal t As Type)
            Registry.ClassesRoot.DeleteSubKeyTree(ClassKey(t), False)
        End Sub

        Private Shared Function ClassKey(ByVal t As Type) As String
            Return "CLSID\" & t.GUID.ToString("B")
        End Function

    End Class

    Public NotInheritable Class ActiveXControlHelpers

        Public Const WM_DESTROY As Integer = &H2
        Public Const WM_SETFOCUS As Integer = &H7
        Public Const WM_LBUTTONDOWN As Integer = &H201
        Public Const WM_RBUTTONDOWN As Integer = &H204
        Public Const WM_PARENTNOTIFY As Integer = &H210

        Public Shared Function GetOleColorFromColor(ByVal c As Color) As Integer
            Return ColorTranslator.ToOle(c)
        End Function

        Public Shared Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
            Return ColorTranslator.FromOle(oleColor)
        End Function

        ' The handler runs when focus leaves the control or any control inside it
        Public Shared Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
            AddHandler ctl.LostFocus, handler
            For Each child As Control In ctl.Controls
                WireUpHandlers(child, handler)
            Next
        End Sub

        ' Focus went to a window of the host that WinForms does not know: forget the active child,
        ' so that coming back raises Enter and the validation events again
        Public Shared Sub HandleFocus(ByVal control As ContainerControl)
            If Not control.ContainsFocus Then control.ActiveControl = Nothing
        End Sub

    End Class

End Namespace
