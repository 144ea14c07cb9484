' The VB6 host's part: puts the control on a form, calls the public member named on the command line
' with the string arguments after it and prints what comes back; "+" starts another call. "daykey"
' stands for today's day key.
' /register and /unregister do regasm's part. With no member, or after setting a property, the form
' stays open until it is closed; Click and DblClick are printed as the host receives them.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports InteropWsdl

Module Example

    Private WithEvents Control As InteropWSDLBririlia

    <STAThread>
    Sub Main(ByVal args As String())
        Dim host As New Form With {.Text = "Host"}
        Control = New InteropWSDLBririlia
        host.Controls.Add(Control)
        host.Show()
        If args.Length = 0 Then
            Application.Run(host)
        ElseIf args(0) = "/register" OrElse args(0) = "/unregister" Then
            Dim marker As Type = If(args(0) = "/register", GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute))
            Dim method As MethodInfo = GetType(InteropWSDLBririlia).GetMethods(BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).First(Function(m) m.IsDefined(marker, False))
            method.Invoke(Nothing, New Object() {GetType(InteropWSDLBririlia)})
            Console.WriteLine(args(0).Substring(1) & "ed " & GetType(InteropWSDLBririlia).GUID.ToString("B"))
        Else
            Dim dayKey As String = Control.getMd5Hash(Format(Now(), "ddMMyyyy"))
            Dim member As String = Nothing
            Dim values As New List(Of Object)
            For Each arg As String In args.Concat({"+"})
                If arg = "+" Then
                    [Call](member, values.ToArray(), host)
                    member = Nothing
                    values.Clear()
                ElseIf member Is Nothing Then
                    member = arg
                Else
                    values.Add(If(arg = "daykey", dayKey, arg))
                End If
            Next
        End If
    End Sub

    ' One call; "+" between calls on the command line gives the host's timer half a second before the next
    Private Sub [Call](ByVal member As String, ByVal values As Object(), ByVal host As Form)
        Dim isProperty As Boolean = GetType(InteropWSDLBririlia).GetProperty(member, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly) IsNot Nothing
        If isProperty AndAlso values.Length > 0 Then
            CallByName(Control, member, CallType.Let, values)
            Application.Run(host)
            Return
        End If
        Console.WriteLine(CallByName(Control, member, If(isProperty, CallType.Get, CallType.Method), values))
        ' Windows that the call opened keep their message loop until they are closed
        Dim tick As Date = Now.AddSeconds(0.5)
        Do While Application.OpenForms.Count > 1 OrElse Now < tick
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub Control_Click() Handles Control.Click
        Console.WriteLine("Click")
    End Sub

    Private Sub Control_DblClick() Handles Control.DblClick
        Console.WriteLine("DblClick")
    End Sub

End Module
