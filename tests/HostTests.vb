Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class HostTests

    ''' <summary>
    ''' The subclass exists only to reach the protected OnClick and OnDoubleClick raisers.
    ''' </summary>
    Private Class ClickedControl
        Inherits InteropWSDLBririlia

        Public Sub ClickTwice()
            OnClick(EventArgs.Empty)
            OnDoubleClick(EventArgs.Empty)
        End Sub
    End Class

    <Fact>
    Public Sub ClickAndDoubleClickReachTheHost()
        Dim heard As New List(Of String)
        Dim control As New ClickedControl
        AddHandler control.Click, Sub() heard.Add("Click")
        ' The test expects OnDoubleClick to surface as DblClick, heard after Click.
        AddHandler control.DblClick, Sub() heard.Add("DblClick")
        control.ClickTwice()
        Assert.Equal({"Click", "DblClick"}, heard)
    End Sub

    <Fact>
    Public Sub OleColoursBecomeTheControlsColours()
        ' OLE colours are 0x00BBGGRR, so &HFF0000 is blue and &HFF is red.
        Dim control As New InteropWSDLBririlia With {.BackgroundColor = &HFF0000, .ForegroundColor = &HFF}
        Assert.Equal(Color.Blue.ToArgb(), control.BackColor.ToArgb())
        Assert.Equal(Color.Red.ToArgb(), control.ForeColor.ToArgb())
    End Sub

    <Fact>
    Public Sub RegistersAndUnregistersAsActiveXControl()
        Dim type As Type = GetType(InteropWSDLBririlia)
        Dim key As String = "CLSID\{a533491a-778a-4dca-9dc7-eee9f5511311}\Control"
        For Each marker As Type In {GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute)}
            ' Finds the private static method marked with each attribute and calls it with the
            ' type. After registering, the Control subkey must exist, and after unregistering it
            ' must be gone.
            type.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic).First(Function(m) m.IsDefined(marker, False)).Invoke(Nothing, {type})
            Using control As RegistryKey = Registry.ClassesRoot.OpenSubKey(key)
                Assert.Equal(marker Is GetType(ComRegisterFunctionAttribute), control IsNot Nothing)
            End Using
        Next
    End Sub

End Class
