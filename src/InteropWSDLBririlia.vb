Imports Microsoft.InteropFormTools
Imports System
Imports System.Reflection
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data
Imports System.IO
Imports System.IO.Directory
Imports System.Data.OleDb
Imports LLCryptoLib
Imports LLCryptoLib.Crypto.TextAlgorithmParameters
Imports LLCryptoLib.Crypto
Imports LLCryptoLib.Crypto.TextCrypterFactory
Imports LLCryptoLib.Crypto.TextAlgorithms
Imports LLCryptoLib.Utils
Imports Microsoft.Office.Interop
Imports System.Threading


''' <summary>
''' Exposes a WinForms user control as an ActiveX/COM control and bridges its Click and DblClick
''' events, focus, validation and color properties to a COM host through ActiveXControlHelpers. The
''' same class also carries utility methods the host can call. Register, CekVersion and KlaimVoucher
''' call a service proxy held in one field, point it at a URL the caller passes in, and share one
''' retry counter. encrypt_function and decrypt_function run LLCryptoLib Rijndael text crypto only
''' when the caller presents the MD5 of the current date. ImportExcelData reads a 47-column asset
''' sheet through Excel interop and the XLSto* helpers into INSERT statements on a VFPOLEDB
''' connection, and ExportExcel writes the same 47 headers from m_fa so the sheet can be imported
''' back. The remaining methods ping hosts, hash text, download a file with pollable progress,
''' delete photo files, and pack or unpack Ionic.Zip archives.
''' </summary>
<ComClass(InteropWSDLBririlia.ClassId, InteropWSDLBririlia.InterfaceId, InteropWSDLBririlia.EventsId)> _
Public Class InteropWSDLBririlia

    ''' <summary>
    ''' The three GUIDs passed to ComClass fix the COM class, interface and event interface
    ''' identities. Changing any of them makes the control a different COM type for hosts registered
    ''' against the old values.
    ''' </summary>
    Public Const ClassId As String = "a533491a-778a-4dca-9dc7-eee9f5511311"
    Public Const InterfaceId As String = "5d6e3f6b-428a-443a-b6fe-53d5124953c3"
    Public Const EventsId As String = "36dec9ad-0d0c-4af9-9229-6a352edf7872"

    ''' <summary>
    ''' Click and DblClick are raised again from the WinForms Click and DoubleClick handlers below,
    ''' so a COM host receives them through the events interface named by EventsId.
    ''' </summary>
    Public Event Click()
    Public Event DblClick()

    ''' <summary>
    ''' One proxy instance serves Register, CekVersion and KlaimVoucher. Each of them overwrites Url
    ''' with the address passed in before calling, so every call goes to the endpoint supplied with
    ''' that call.
    ''' </summary>
    Private WSDLBririlia As New InteropWsdl.com.bririlia.ecn.BririliaSoftwareNetwork

    ''' <summary>
    ''' Attempt counter shared by the three web-service wrappers. Each wrapper resets it to zero on
    ''' entry, and it is compared against 5 to choose between another attempt and returning "error
    ''' code 508".
    ''' </summary>
    Private retryCount As Integer = 0

    ''' <summary>
    ''' Called during COM registration of the assembly, so that ComRegistration can write the extra
    ''' registry entries that let hosts load this type as an ActiveX control.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As System.Type)
        ComRegistration.RegisterControl(t)
    End Sub

    ''' <summary>
    ''' Counterpart of Register, called when the assembly is unregistered, so that ComRegistration
    ''' removes the control entries it added.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.Runtime.InteropServices.ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As System.Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        RaiseEvent DblClick()
    End Sub

    ''' <summary>
    ''' Overloads redeclares Visible so it appears on the COM interface; both accessors pass
    ''' straight through to the base control.
    ''' </summary>
    Public Overloads Property Visible() As Boolean
        Get
            Visible = MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' Redeclared for the same reason as Visible, so COM callers can read and set the base Enabled
    ''' state.
    ''' </summary>
    Public Overloads Property Enabled() As Boolean
        Get
            Enabled = MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' COM hosts exchange colors as OLE_COLOR integers, so the getter converts ForeColor to that
    ''' form and the setter turns an incoming integer back into a Color.
    ''' </summary>
    Public Property ForegroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(Me.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            Me.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same OLE_COLOR conversion as ForegroundColor, applied to BackColor.
    ''' </summary>
    Public Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(Me.BackColor)
        End Get
        Set(ByVal Value As Integer)
            Me.BackColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Background images are not supported. The getter always returns Nothing, and setting any
    ''' non-null value shows an information box while the base image is cleared in every case.
    ''' </summary>
    Public Overrides Property BackgroundImage() As Image
        Get
            Return Nothing
        End Get

        Set(ByVal Value As Image)
            If Value IsNot Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()

        MyBase.Refresh()

    End Sub

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus

        ActiveXControlHelpers.HandleFocus(Me)

    End Sub

    ''' <summary>
    ''' OnCreateControl is called directly after InitializeComponent, so its create-time logic runs
    ''' while the object is being constructed.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        OnCreateControl()

    End Sub

    ''' <summary>
    ''' Every message still reaches MyBase.WndProc at the end. The branches only add Enter or
    ''' Dispose calls before normal processing, so dropping that final call would stop all default
    ''' window handling.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Deal with horrible WinForms focus issue. .NET gets keyboard focus when it shouldn't,
        ' as when tabbing from one COM control to another in the VB6 app. This probably
        ' wouldn't be necessary in real code that doesn't need to deal with the legacy
        ' app's TABBING problems, but I wanted to highlight this anyway.
        If m.Msg = ActiveXControlHelpers.WM_SETFOCUS Then
            Me.OnEnter(New EventArgs)
        ElseIf m.Msg = ActiveXControlHelpers.WM_PARENTNOTIFY AndAlso (m.WParam.ToInt32 = ActiveXControlHelpers.WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = ActiveXControlHelpers.WM_RBUTTONDOWN) Then
            ' If we get mouse down over the child controls, this generally indicates that we're beginning
            ' a click. If we don't already have focus, raise Enter first in order to get correct Enter, Validating, etc
            If Not Me.ContainsFocus Then
                Me.OnEnter(New EventArgs)
            End If
        ElseIf m.Msg = ActiveXControlHelpers.WM_DESTROY AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
            ' When we get WM_DESTROY we can guarantee that we won't get any new messages
            Me.Dispose()
        End If

        ' Runs after the extra Enter handling, so Enter is raised before the control processes the
        ' focus or mouse message itself.
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Each child control added to the user control has ValidationHandler hooked up through
    ''' WireUpHandlers. This is how focus leaving a child gets checked against the control as a
    ''' whole.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded

        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)

    End Sub

    ''' <summary>
    ''' Raises Leave, Validating and Validated on the user control itself, but only once focus has
    ''' left it entirely. While any child still holds focus it returns at once. When
    ''' CausesValidation is False, only Leave is raised.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)

        If Me.ContainsFocus Then Exit Sub

        Me.OnLeave(e)
        If Me.CausesValidation Then
            Dim cea As New System.ComponentModel.CancelEventArgs()
            Me.OnValidating(cea)
            ' A cancelled Validating with an active child sends focus back to that child and skips
            ' Validated. If no child is active, Validated is raised even though Validating was
            ' cancelled.
            If cea.Cancel AndAlso Me.ActiveControl IsNot Nothing Then
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If

    End Sub



    ''' <summary>
    ''' Calls SubcribeApplication through the proxy and returns its result. Any exception leads to
    ''' another attempt unless its text reports a 404. The return type is Object because the proxy
    ''' result and the error-code strings both come back through it.
    ''' </summary>
    Public Function Register(ByVal WsdlAdress As String, ByVal Email As String, ByVal Serial As String, ByVal TipeLisensi As String, ByVal Salt As String, ByVal Hash As String) As Object


        ' Resetting here gives each call a full set of attempts, even when an earlier call used
        ' them all up.
        retryCount = 0
        While (True)
            Try
                WSDLBririlia.Url = WsdlAdress
                Return WSDLBririlia.SubcribeApplication(Email, Serial, TipeLisensi, Salt, Hash)
            Catch ex As Exception
                ' The 404 test searches the whole exception text, including type name, message and
                ' stack trace. Any such failure returns "error code 509" at once, without
                ' retrying.
                If ex.ToString.Contains("status 404") Then
                    Return "error code 509"
                End If
                ' Failures raise the counter from 0 up to 6, with the test passing at values 0
                ' through 5. So the service is called seven times in all, and the seventh failure
                ' returns "error code 508".
                If retryCount <= 5 Then
                    retryCount = retryCount + 1
                Else
                    Return "error code 508"
                End If

            End Try
        End While
    End Function

    ''' <summary>
    ''' Same retry scheme as Register around CheckVersion: up to seven calls, "error code 509" at
    ''' once on a 404 in the exception text, and "error code 508" after the seventh failure. A
    ''' successful string result is returned unchanged.
    ''' </summary>
    Public Function CekVersion(ByVal WsdlAdress As String, ByVal Serial As String, ByVal Activation As String, ByVal User As String, ByVal Company As String, ByVal Doc As String, ByVal WorkStation As String, ByVal AppVersion As String, ByVal AppBuild As String, ByVal Salt As String, ByVal Hash As String) As String
        retryCount = 0
        While (True)
            Try
                WSDLBririlia.Url = WsdlAdress
                Return WSDLBririlia.CheckVersion(Serial, Activation, User, Company, Doc, WorkStation, AppVersion, AppBuild, Salt, Hash)
            Catch ex As Exception
                If ex.ToString.Contains("status 404") Then
                    Return "error code 509"
                End If
                If retryCount <= 5 Then
                    retryCount = retryCount + 1
                Else
                    Return "error code 508"
                End If

            End Try
        End While


    End Function

    ''' <summary>
    ''' Returns True only when one ping to a fixed public host name gets a Success reply. A timeout
    ''' or any other status gives False. Exceptions from Send, such as a name that cannot be
    ''' resolved, also give False.
    ''' </summary>
    Public Function CheckConnection() As Boolean
        Dim objping As New System.Net.NetworkInformation.Ping
        Try
            Dim objreply As System.Net.NetworkInformation.PingReply
            objreply = objping.Send("google.com")
            Return objreply.Status = System.Net.NetworkInformation.IPStatus.Success
        Catch ex As Exception
            'If the above goes wrong, an error will be thrown
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces the lowercase hexadecimal MD5 of the input, turning 16 hash bytes into 32
    ''' characters with two per byte via "x2". Encoding.Default is the machine's ANSI code page, so
    ''' ASCII input hashes the same everywhere while non-ASCII text can differ between machines.
    ''' </summary>
    Public Function getMd5Hash(ByVal input As String) As String

        ' Create a new instance of the MD5 object.
        Dim md5Hasher As MD5 = MD5.Create()

        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte() = md5Hasher.ComputeHash(Encoding.Default.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()

    End Function

    ''' <summary>
    ''' Deletes every file under PathRootPhoto, in all subdirectories, whose name is Id followed by
    ''' a dot and any extension. For Id "A01", both A01.jpg and A01.png in any subfolder match.
    ''' Finding no match still returns "success".
    ''' </summary>
    Public Function DeletePhotoAbsent(ByVal PathRootPhoto As String, ByVal Id As String) As String

        Dim pathresult() As String
        ' The search runs before the Try, so a missing or inaccessible root throws to the caller
        ' instead of being returned as exception text.
        pathresult = Directory.GetFiles(PathRootPhoto, Id & ".*", SearchOption.AllDirectories)

        ' A failure on one file stops the loop and returns that exception's full text. Files
        ' deleted before it stay deleted.
        Try
            Dim files As String
            For Each files In pathresult
                File.Delete(files)
            Next files
            Return "success"
        Catch ex As Exception
            Return ex.ToString
        End Try


    End Function

    ''' <summary>
    ''' Builds the daily key that encrypt_function and decrypt_function compare against. The current
    ''' local date is formatted as eight digits (day, month, four-digit year), UTF-8 encoded, MD5
    ''' hashed and written as 32 lowercase hex characters. A caller must derive the same value from
    ''' the same date for the gate to open.
    ''' </summary>
    Private Function KeyMd5() As String
        Dim byteRes As Byte()
        Dim byteDate As Byte()

        ' Now() is local time, so the key changes at local midnight. A key computed just before
        ' midnight no longer matches just after it.
        byteDate = System.Text.Encoding.UTF8.GetBytes(Format(Now(), "ddMMyyyy"))

        Dim sampleProvider As New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' Same hex conversion as getMd5Hash, but the input bytes are UTF-8 rather than the ANSI
        ' code page. For the all-digit date string both encodings give the same bytes.
        byteRes = sampleProvider.ComputeHash(byteDate)

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To byteRes.Length - 1
            sBuilder.Append(byteRes(i).ToString("x2"))
        Next i
        ' Return the hexadecimal string.
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Encrypts input_string with LLCryptoLib Rijndael, using parameter_key as the algorithm
    ''' parameters, and returns Base64 text. This happens only when key equals today's KeyMd5 value;
    ''' any other key returns "error code 154" and leaves the input untouched.
    ''' </summary>
    Public Function encrypt_function(ByVal input_string As String, ByVal parameter_key As String, ByVal key As String) As String
        Dim hasil As String
        Dim encrypt As TextCrypter

        If KeyMd5() = key Then
            ' par is a class field rebuilt on every call, so each encryption uses only the
            ' parameter_key passed to this call.
            par = New TextAlgorithmParameters(parameter_key)

            ' Create crypter object, which will perform encryption
            encrypt = Crypto.TextCrypterFactory.Create(LLCryptoLib.Crypto.SupportedTextAlgorithms.Rijndael, par)

            ' Encrypting data
            hasil = encrypt.Base64EncryptDecrypt(input_string, True)
            Return hasil
        Else
            Return "error code 154"
        End If

    End Function

    ''' <summary>
    ''' Mirror of encrypt_function: the same daily key gate and "error code 154", the same parameter
    ''' handling, and the final flag False so the input is decoded from Base64 and decrypted.
    ''' </summary>
    Public Function decrypt_function(ByVal input_string As String, ByVal parameter_key As String, ByVal key As String) As String
        Dim hasil As String

        If KeyMd5() = key Then
            par = New TextAlgorithmParameters(parameter_key)

            ' Create crypter object, which will perform decryption
            Dim decrypter = Crypto.TextCrypterFactory.Create(LLCryptoLib.Crypto.SupportedTextAlgorithms.Rijndael, par)

            ' Decrypting data
            hasil = decrypter.Base64EncryptDecrypt(input_string, False)
            ' A failed decryption is recognised only when this exact message text comes back as
            ' the result, and it is mapped to "error code 500". Any other text is returned as the
            ' plaintext.
            If hasil = "Rijndael decryption failed: wrong password or invalid input data." Then
                Return "error code 500"
            Else
                Return hasil
            End If

        Else
            Return "error code 154"
        End If

    End Function

    ''' <summary>
    ''' Pings the given address once and returns "Online" on success, otherwise the IPStatus name
    ''' such as "TimedOut". Exceptions from Send are not caught, so an unresolvable name reaches the
    ''' caller as an exception, not a status string.
    ''' </summary>
    Public Function cek_koneksi_ip(ByVal ip_ As String) As String
        Dim myPing As New Ping()
        Dim myPingReply As PingReply = myPing.Send(ip_)

        If myPingReply.Status = IPStatus.Success Then
            Return "Online"
        Else
            Return myPingReply.Status.ToString
        End If
    End Function

    ''' <summary>
    ''' Algorithm parameters shared by encrypt_function and decrypt_function; each of them assigns
    ''' it before use.
    ''' </summary>
    Private par As LLCryptoLib.Crypto.TextAlgorithmParameters
    ''' <summary>
    ''' Row-level success flag shared by ImportExcelData and the XLSto* converters. ImportExcelData
    ''' sets it True before each row, and a converter sets it False on bad input (or, for dates,
    ''' empty input). Once it is False, every later converter in the row returns its default without
    ''' reading its value.
    ''' </summary>
    Private ImportSukses As Boolean
    ''' <summary>
    ''' Last download percentage, written by client_ProgressChanged and returned by getprogress. It
    ''' is not reset when a new download starts, so it shows the old value until the first progress
    ''' event of the new download.
    ''' </summary>
    Public proses As Integer = 0

    ''' <summary>
    ''' WithEvents lets client_ProgressChanged handle this client's DownloadProgressChanged event.
    ''' The same WebClient is reused for every dl1 call.
    ''' </summary>
    Dim WithEvents client As New WebClient()

    ''' <summary>
    ''' Starts an asynchronous download of url into the file dest and returns True as soon as it is
    ''' started, not when it finishes. Only progress is exposed, through getprogress. WebClient runs
    ''' one operation at a time, so starting a second download while one is active throws and
    ''' returns False, as does an invalid URL.
    ''' </summary>
    Public Function dl1(ByVal url As String, ByVal dest As String) As Boolean
        Try
            client.DownloadFileAsync(New Uri(url), dest)

            Return True

        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts bytes received into a whole percentage for getprogress. For 1,000 of 3,000 bytes
    ''' the value is 33.33, and Convert.ToInt16 rounds it to 33.
    ''' </summary>
    Public Sub client_ProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs) Handles client.DownloadProgressChanged
        Dim bytesIn As Double = e.BytesReceived
        Dim totalBytes As Double = e.TotalBytesToReceive
        ' The total size is unknown when the server sends no length
        If totalBytes > 0 Then
            Dim percentage = bytesIn / totalBytes * 100
            proses = Convert.ToInt16(percentage)
        End If

    End Sub

    Public Function getprogress() As Integer

        Return proses
    End Function

    ''' <summary>
    ''' Wraps ClaimVoucher in the same scheme as Register. The proxy URL comes from WsdlAdress,
    ''' there are up to seven attempts, a 404 in the exception text returns "error code 509" at
    ''' once, and the last failure returns "error code 508".
    ''' </summary>
    Public Function KlaimVoucher(ByVal WsdlAdress As String, ByVal voucherid As String, ByVal serial As String, ByVal timestamp As String) As Object

        retryCount = 0
        While (True)
            Try
                WSDLBririlia.Url = WsdlAdress
                Return WSDLBririlia.ClaimVoucher(voucherid, serial, timestamp)
            Catch ex As Exception
                If ex.ToString.Contains("status 404") Then
                    Return "error code 509"
                End If
                If retryCount <= 5 Then
                    retryCount = retryCount + 1
                Else
                    Return "error code 508"
                End If

            End Try
        End While

    End Function

    ''' <summary>
    ''' Turns a cell value into a date(yyyy, MM, dd) literal for the INSERT built by
    ''' ImportExcelData, with a trailing comma unless WithComma is False. An empty value, or a row
    ''' already marked failed, yields today's date and clears ImportSukses. So unlike numbers and
    ''' strings, an empty date cell cancels the import.
    ''' </summary>
    Private Function XLStoDate(ByRef CparValue As String, Optional ByVal WithComma As Boolean = True) As String

        Dim currentDate As Date
        currentDate = Now()

        If CparValue <> "" And ImportSukses Then

            Try
                ' Date.Parse follows the thread culture, which ImportExcelData sets to en-US, so
                ' text dates are read month first. The pattern writes zero-padded year, month and
                ' day separated by comma and space.
                XLStoDate = "date(" + Date.Parse(CparValue).ToString("yyyy, MM, dd") + ")"

            Catch ex As Exception
                ' Shows the failing text and marks the row failed. The fallback literal only keeps
                ' the SQL text well formed, because ImportExcelData does not run the INSERT once
                ' ImportSukses is False.
                MessageBox.Show("An error occurred while translating the data" & vbCrLf & "Date Value" & vbTab & ":" + CparValue, "Import data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ImportSukses = False
                XLStoDate = "date(" + currentDate.ToString("yyyy, MM, dd") + ")"

            End Try

        Else
            XLStoDate = "date(" + currentDate.ToString("yyyy, MM, dd") + ")"

            ImportSukses = False
        End If

        If WithComma Then XLStoDate += ","
    End Function

    ''' <summary>
    ''' Passes numeric text through unchanged as a SQL number, with a trailing comma unless
    ''' WithComma is False. An empty cell becomes "0" without failing the row. Non-numeric text
    ''' shows an error, clears ImportSukses and also yields "0".
    ''' </summary>
    Private Function XLStoNum(ByRef CparValue As String, Optional ByVal WithComma As Boolean = True) As String
        If CparValue <> "" And ImportSukses Then

            Try
                If IsNumeric(CparValue) Then
                    XLStoNum = CparValue

                Else
                    MessageBox.Show("An error occurred while translating the data" & vbCrLf & "Numeric Value" & vbTab & ":" + CparValue, "Import data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ImportSukses = False
                    XLStoNum = "0"
                End If
            Catch ex As Exception
                MessageBox.Show("An error occurred while translating the data" & vbCrLf & "Numeric Value" & vbTab & ":" + CparValue, "Import data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ImportSukses = False
                XLStoNum = "0"
            End Try

        Else
            XLStoNum = "0"

        End If


        If WithComma Then XLStoNum += ","
    End Function

    ''' <summary>
    ''' Wraps a cell value in single quotes as a string literal, with a trailing comma unless
    ''' WithComma is False. Empty input or an already failed row gives the empty literal '', which
    ''' ImportExcelData also uses to detect the end of the data. For example, it's becomes 'it' +
    ''' "'" + 's'.
    ''' </summary>
    Private Function XLStoString(ByRef CparValue As String, Optional ByVal WithComma As Boolean = True) As String
        If CparValue <> "" And ImportSukses Then
            Try
                ' A quote inside the value is written as a separate "'" literal joined to the rest
                XLStoString = "'" + CparValue.Replace("'", "' + ""'"" + '") + "'"
            Catch ex As Exception
                MessageBox.Show("An error occurred while translating the data" & vbCrLf & "Numeric Value" & vbTab & ":" + CparValue, "Import data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ImportSukses = False
                XLStoString = "''"
            End Try

        Else
            XLStoString = "''"
        End If

        If WithComma Then XLStoString += ","
    End Function

    ''' <summary>
    ''' Releases one COM reference to an Excel object, then forces a garbage collection so the
    ''' runtime wrappers are finalised. A failure shows a message box instead of throwing, so the
    ''' remaining objects are still released.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
            MessageBox.Show("Unable to release the Object " + ex.Message)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Excel objects opened by ImportExcelData and torn down by CloseXlApp. xlWorkSheet is also the
    ''' For Each variable of the template search, so after Exit For it refers to the sheet whose
    ''' header row matched.
    ''' </summary>
    Dim xlApp As Microsoft.Office.Interop.Excel.Application
    Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
    Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet

    ''' <summary>
    ''' Must run only after ImportExcelData has opened xlApp and xlWorkBook. Setting Saved and then
    ''' calling Save writes the workbook back to the file it was opened from. After close and quit,
    ''' the sheet, workbook and application are released in that order, innermost first.
    ''' </summary>
    Private Sub CloseXlApp()

        xlWorkBook.Saved = True
        xlWorkBook.Save()
        xlWorkBook.Close()
        xlApp.Workbooks.Close()
        xlApp.Quit()

        releaseObject(xlWorkSheet)
        releaseObject(xlWorkBook)
        releaseObject(xlApp)

    End Sub

    ''' <summary>
    ''' Lets the user pick a spreadsheet and finds a sheet whose first row holds the 47 expected
    ''' headers. It then empties ImportAsset in the VFPOLEDB data source at LcPath and inserts one
    ''' record per sheet row until the first empty FA_TAG cell. Returns the chosen path when every
    ''' row goes in; returns "" on cancel, no template, a failed row or any exception.
    ''' </summary>
    Public Function ImportExcelData(ByRef LcPath As String) As String
        Dim sqlstr As String

        Dim LcGetPath As String = ""
        Dim cultOriginalThread As _
        Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Try
            ' The thread culture is forced to en-US for the whole import, so Date.Parse and
            ' IsNumeric behave the same on every machine. The original culture saved above is
            ' restored after the Try, on both the success and error paths.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")

            Dim FileBrowse As New OpenFileDialog
            FileBrowse.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            FileBrowse.Filter = "All Files (*.*)|*.*|Excel files (*.xlsx)|*.xlsx|CSV Files (*.csv)|*.csv|XLS Files (*.xls)|*xls"
            ' Passing Me makes this control the owner of the modal dialog.
            If FileBrowse.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                LcGetPath = FileBrowse.FileName
                xlApp = New Microsoft.Office.Interop.Excel.ApplicationClass

                ' Excel runs hidden with alerts off, so opening the workbook brings up no windows
                ' or prompts.
                xlApp.Visible = False
                xlApp.DisplayAlerts = False
                xlWorkBook = xlApp.Workbooks.Open(LcGetPath)
                ' Once the workbook is open, the Finally always runs CloseXlApp, whether the
                ' import completes, stops on a bad row or throws.
                Try
                Dim formatFound As Boolean = False
                Dim LiRowCount As Integer

                ' Sheets are tried in workbook order. The first one whose row 1 matches all 47
                ' names case-insensitively, with column 48 empty, is used, so an extra header
                ' column rejects a sheet. Because And does not short-circuit, all 48 cells are
                ' read for every sheet.
                For Each xlWorkSheet In xlWorkBook.Worksheets
                    If UCase(xlWorkSheet.Cells(1, 1).Value) = UCase("fa_tag") _
                    And UCase(xlWorkSheet.Cells(1, 2).Value) = UCase("fa_desc") _
                    And UCase(xlWorkSheet.Cells(1, 3).Value) = UCase("fa_model") _
                    And UCase(xlWorkSheet.Cells(1, 4).Value) = UCase("grp_code") _
                    And UCase(xlWorkSheet.Cells(1, 5).Value) = UCase("loc_code") _
                    And UCase(xlWorkSheet.Cells(1, 6).Value) = UCase("cost_no") _
                    And UCase(xlWorkSheet.Cells(1, 7).Value) = UCase("custd_code") _
                    And UCase(xlWorkSheet.Cells(1, 8).Value) = UCase("vend_code") _
                    And UCase(xlWorkSheet.Cells(1, 9).Value) = UCase("fa_acqdate") _
                    And UCase(xlWorkSheet.Cells(1, 10).Value) = UCase("fa_acqcost") _
                    And UCase(xlWorkSheet.Cells(1, 11).Value) = UCase("fa_purc") _
                    And UCase(xlWorkSheet.Cells(1, 12).Value) = UCase("fa_bookrate") _
                    And UCase(xlWorkSheet.Cells(1, 13).Value) = UCase("srv_id") _
                    And UCase(xlWorkSheet.Cells(1, 14).Value) = UCase("srv_next") _
                    And UCase(xlWorkSheet.Cells(1, 15).Value) = UCase("srv_contract") _
                    And UCase(xlWorkSheet.Cells(1, 16).Value) = UCase("srv_wrty") _
                    And UCase(xlWorkSheet.Cells(1, 17).Value) = UCase("private_use") _
                    And UCase(xlWorkSheet.Cells(1, 18).Value) = UCase("depr_mth") _
                    And UCase(xlWorkSheet.Cells(1, 19).Value) = UCase("depr_rate") _
                    And UCase(xlWorkSheet.Cells(1, 20).Value) = UCase("depr_residu") _
                    And UCase(xlWorkSheet.Cells(1, 21).Value) = UCase("depr_owdv") _
                    And UCase(xlWorkSheet.Cells(1, 22).Value) = UCase("tax_mth") _
                    And UCase(xlWorkSheet.Cells(1, 23).Value) = UCase("tax_rate") _
                    And UCase(xlWorkSheet.Cells(1, 24).Value) = UCase("tax_residu") _
                    And UCase(xlWorkSheet.Cells(1, 25).Value) = UCase("tax_owdv") _
                    And UCase(xlWorkSheet.Cells(1, 26).Value) = UCase("fa_life") _
                    And UCase(xlWorkSheet.Cells(1, 27).Value) = UCase("tran_date") _
                    And UCase(xlWorkSheet.Cells(1, 28).Value) = UCase("tran_status") _
                    And UCase(xlWorkSheet.Cells(1, 29).Value) = UCase("tran_type") _
                    And UCase(xlWorkSheet.Cells(1, 30).Value) = UCase("class_code") _
                    And UCase(xlWorkSheet.Cells(1, 31).Value) = UCase("fa_oldid") _
                    And UCase(xlWorkSheet.Cells(1, 32).Value) = UCase("status") _
                    And UCase(xlWorkSheet.Cells(1, 33).Value) = UCase("user_id") _
                    And UCase(xlWorkSheet.Cells(1, 34).Value) = UCase("last_upd") _
                    And UCase(xlWorkSheet.Cells(1, 35).Value) = UCase("drcr") _
                    And UCase(xlWorkSheet.Cells(1, 36).Value) = UCase("ac_no") _
                    And UCase(xlWorkSheet.Cells(1, 37).Value) = UCase("descr") _
                    And UCase(xlWorkSheet.Cells(1, 38).Value) = UCase("fa_purcdate") _
                    And UCase(xlWorkSheet.Cells(1, 39).Value) = UCase("fa_lifemth") _
                    And UCase(xlWorkSheet.Cells(1, 40).Value) = UCase("fa_id") _
                    And UCase(xlWorkSheet.Cells(1, 41).Value) = UCase("serialno") _
                    And UCase(xlWorkSheet.Cells(1, 42).Value) = UCase("picfile") _
                    And UCase(xlWorkSheet.Cells(1, 43).Value) = UCase("barcode") _
                    And UCase(xlWorkSheet.Cells(1, 44).Value) = UCase("brand") _
                    And UCase(xlWorkSheet.Cells(1, 45).Value) = UCase("color") _
                    And UCase(xlWorkSheet.Cells(1, 46).Value) = UCase("condition") _
                    And UCase(xlWorkSheet.Cells(1, 47).Value) = UCase("manufacturer") _
                    And xlWorkSheet.Cells(1, 48).Value = "" Then
                        formatFound = True
                        Exit For
                    End If
                Next

                ' With no matching sheet the data source is never opened, so ImportAsset keeps
                ' whatever it held before.
                If formatFound Then
                    ' Data starts in row 2, directly under the header row.
                    LiRowCount = 2


                    ' LcPath becomes the Data Source of the VFPOLEDB connection. ExportExcel
                    ' builds the identical string, so both methods work on the same data location.
                    Dim myDbConnection As New OleDb.OleDbConnection("Provider=VFPOLEDB.4;Data Source=" & LcPath & ";Mode=Share Deny None; Persist Security Info=True;Extended Properties=dBase IV;Collating Sequence=MACHINE")

                    Using (myDbConnection)
                        Using myDbCommand As OleDbCommand = New OleDbCommand() With {.Connection = myDbConnection}
                            myDbConnection.Open()
                            ' ImportAsset is emptied before any row is read. After a cancelled
                            ' import it therefore holds only the rows inserted before the failing
                            ' one.
                            Dim cmDelete = "delete from ImportAsset"
                            Dim myDelete As OleDbCommand
                            myDelete = New OleDbCommand(cmDelete, myDbConnection)
                            myDelete.ExecuteNonQuery()

                            Dim FA_TAG As String
                            Dim FA_TAG_SQL As String
                            Dim FA_DESC As String
                            Dim FA_MODEL As String
                            Dim GRP_CODE As String
                            Dim LOC_CODE As String
                            Dim COST_NO As String
                            Dim CUSTD_CODE As String
                            Dim VEND_CODE As String
                            Dim FA_ACQDATE As String
                            Dim FA_ACQCOST As String
                            Dim FA_PURC As String
                            Dim FA_BOOKRATE As String
                            Dim SRV_ID As String
                            Dim SRV_NEXT As String
                            Dim SRV_CONTRACT As String
                            Dim SRV_WRTY As String
                            Dim PRIVATE_USE As String
                            Dim DEPR_MTH As String
                            Dim DEPR_RATE As String
                            Dim DEPR_RESIDU As String
                            Dim DEPR_OWDV As String
                            Dim TAX_MTH As String
                            Dim TAX_RATE As String
                            Dim TAX_RESIDU As String
                            Dim TAX_OWDV As String
                            Dim FA_LIFE As String
                            Dim TRAN_DATE As String
                            Dim TRAN_STATUS As String
                            Dim TRAN_TYPE As String
                            Dim CLASS_CODE As String
                            Dim FA_OLDID As String
                            Dim STATUS As String
                            Dim USER_ID As String
                            Dim LAST_UPD As String
                            Dim DRCR As String
                            Dim AC_NO As String
                            Dim DESCR As String
                            Dim FA_PURCDATE As String
                            Dim FA_LIFEMTH As String
                            Dim FA_ID As String
                            Dim SERIALNO As String
                            Dim PICFILE As String
                            Dim BARCODE As String
                            Dim BRAND As String
                            Dim COLOR As String
                            Dim CONDITION As String
                            Dim MANUFACTURER As String

                            ImportSukses = True

                            ' The loop stops at the first row whose FA_TAG cell converts to '',
                            ' meaning an empty cell. An empty tag partway down the sheet ends the
                            ' import there, and the rows below it are not read.
                            Do While XLStoString(xlWorkSheet.Cells(LiRowCount, 1).value, False) <> "''"
                                ' Reset for every row, so only this row's conversions decide
                                ' whether its INSERT runs.
                                ImportSukses = True
                                ' FA_TAG has no trailing comma because it only feeds the
                                ' cancellation message. FA_TAG_SQL is the same value with a comma,
                                ' for the VALUES list.
                                FA_TAG = XLStoString(xlWorkSheet.Cells(LiRowCount, 1).value, False)
                                FA_TAG_SQL = XLStoString(xlWorkSheet.Cells(LiRowCount, 1).value)
                                FA_DESC = XLStoString(xlWorkSheet.Cells(LiRowCount, 2).value)
                                FA_MODEL = XLStoString(xlWorkSheet.Cells(LiRowCount, 3).value)
                                GRP_CODE = XLStoString(xlWorkSheet.Cells(LiRowCount, 4).value)
                                LOC_CODE = XLStoString(xlWorkSheet.Cells(LiRowCount, 5).value)
                                COST_NO = XLStoString(xlWorkSheet.Cells(LiRowCount, 6).value)
                                CUSTD_CODE = XLStoString(xlWorkSheet.Cells(LiRowCount, 7).value)
                                VEND_CODE = XLStoString(xlWorkSheet.Cells(LiRowCount, 8).value)
                                ' The converter chosen per column sets the SQL form of the value.
                                ' Six columns go through XLStoDate (9, 14, 16, 27, 34, 38),
                                ' fourteen through XLStoNum, and the remaining 27 through
                                ' XLStoString.
                                FA_ACQDATE = XLStoDate(xlWorkSheet.Cells(LiRowCount, 9).value)
                                FA_ACQCOST = XLStoNum(xlWorkSheet.Cells(LiRowCount, 10).value)
                                FA_PURC = XLStoNum(xlWorkSheet.Cells(LiRowCount, 11).value)
                                FA_BOOKRATE = XLStoNum(xlWorkSheet.Cells(LiRowCount, 12).value)
                                SRV_ID = XLStoString(xlWorkSheet.Cells(LiRowCount, 13).value)
                                SRV_NEXT = XLStoDate(xlWorkSheet.Cells(LiRowCount, 14).value)
                                SRV_CONTRACT = XLStoString(xlWorkSheet.Cells(LiRowCount, 15).value)
                                SRV_WRTY = XLStoDate(xlWorkSheet.Cells(LiRowCount, 16).value)
                                PRIVATE_USE = XLStoNum(xlWorkSheet.Cells(LiRowCount, 17).value)
                                DEPR_MTH = XLStoNum(xlWorkSheet.Cells(LiRowCount, 18).value)
                                DEPR_RATE = XLStoNum(xlWorkSheet.Cells(LiRowCount, 19).value)
                                DEPR_RESIDU = XLStoNum(xlWorkSheet.Cells(LiRowCount, 20).value)
                                DEPR_OWDV = XLStoNum(xlWorkSheet.Cells(LiRowCount, 21).value)
                                TAX_MTH = XLStoNum(xlWorkSheet.Cells(LiRowCount, 22).value)
                                TAX_RATE = XLStoNum(xlWorkSheet.Cells(LiRowCount, 23).value)
                                TAX_RESIDU = XLStoNum(xlWorkSheet.Cells(LiRowCount, 24).value)
                                TAX_OWDV = XLStoNum(xlWorkSheet.Cells(LiRowCount, 25).value)
                                FA_LIFE = XLStoNum(xlWorkSheet.Cells(LiRowCount, 26).value)
                                TRAN_DATE = XLStoDate(xlWorkSheet.Cells(LiRowCount, 27).value)
                                TRAN_STATUS = XLStoString(xlWorkSheet.Cells(LiRowCount, 28).value)
                                TRAN_TYPE = XLStoString(xlWorkSheet.Cells(LiRowCount, 29).value)
                                CLASS_CODE = XLStoString(xlWorkSheet.Cells(LiRowCount, 30).value)
                                FA_OLDID = XLStoString(xlWorkSheet.Cells(LiRowCount, 31).value)
                                STATUS = XLStoString(xlWorkSheet.Cells(LiRowCount, 32).value)
                                USER_ID = XLStoString(xlWorkSheet.Cells(LiRowCount, 33).value)
                                LAST_UPD = XLStoDate(xlWorkSheet.Cells(LiRowCount, 34).value)
                                DRCR = XLStoString(xlWorkSheet.Cells(LiRowCount, 35).value)
                                AC_NO = XLStoString(xlWorkSheet.Cells(LiRowCount, 36).value)
                                DESCR = XLStoString(xlWorkSheet.Cells(LiRowCount, 37).value)
                                FA_PURCDATE = XLStoDate(xlWorkSheet.Cells(LiRowCount, 38).value)
                                FA_LIFEMTH = XLStoNum(xlWorkSheet.Cells(LiRowCount, 39).value)
                                FA_ID = XLStoString(xlWorkSheet.Cells(LiRowCount, 40).value)
                                SERIALNO = XLStoString(xlWorkSheet.Cells(LiRowCount, 41).value)
                                PICFILE = XLStoString(xlWorkSheet.Cells(LiRowCount, 42).value)
                                BARCODE = XLStoString(xlWorkSheet.Cells(LiRowCount, 43).value)
                                BRAND = XLStoString(xlWorkSheet.Cells(LiRowCount, 44).value)
                                COLOR = XLStoString(xlWorkSheet.Cells(LiRowCount, 45).value)
                                CONDITION = XLStoString(xlWorkSheet.Cells(LiRowCount, 46).value)
                                ' The last value is built without a comma, so the VALUES list
                                ' closes cleanly at ")".
                                MANUFACTURER = XLStoString(xlWorkSheet.Cells(LiRowCount, 47).value, False)

                                If ImportSukses = True Then

                                    ' VALUES is positional, so the 47 values must follow the
                                    ' column order of ImportAsset. Adding or reordering a column
                                    ' means changing the header check, this list and the table
                                    ' together.
                                    sqlstr = "INSERT INTO ImportAsset VALUES(" & FA_TAG_SQL & FA_DESC & FA_MODEL & GRP_CODE & LOC_CODE & COST_NO & CUSTD_CODE & VEND_CODE & FA_ACQDATE & FA_ACQCOST & FA_PURC & FA_BOOKRATE & SRV_ID & SRV_NEXT & SRV_CONTRACT & SRV_WRTY & PRIVATE_USE & DEPR_MTH & DEPR_RATE & DEPR_RESIDU & DEPR_OWDV & TAX_MTH & TAX_RATE & TAX_RESIDU & TAX_OWDV & FA_LIFE & TRAN_DATE & TRAN_STATUS & TRAN_TYPE & CLASS_CODE & FA_OLDID & STATUS & USER_ID & LAST_UPD & DRCR & AC_NO & DESCR & FA_PURCDATE & FA_LIFEMTH & FA_ID & SERIALNO & PICFILE & BARCODE & BRAND & COLOR & CONDITION & MANUFACTURER & ")"
                                    Dim myIN As OleDbCommand
                                    myIN = New OleDbCommand(sqlstr, myDbConnection)
                                    myIN.ExecuteNonQuery()

                                Else
                                    ' At the first failed row, a message names its tag, the loop
                                    ' ends and LcGetPath is cleared so the method returns "". Rows
                                    ' inserted earlier stay in ImportAsset.
                                    MessageBox.Show("There was a problem during the import process FA TAG " & FA_TAG & "." & vbCrLf & "Import process canceled", "Import data canceled", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    ImportSukses = True
                                    LcGetPath = ""
                                    Exit Do
                                End If
                                LiRowCount = LiRowCount + 1
                            Loop
                            myDbConnection.Close()
                        End Using
                    End Using
                Else
                    ' No sheet matched the header template, so nothing is imported and "" is
                    ' returned.
                    MessageBox.Show("Applications can not find template format to import data from Excel files you choose.", "Import Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    LcGetPath = ""
                End If
                Finally
                CloseXlApp()
                End Try
            Else
                MessageBox.Show("You did not select a file, import canceled", "Import Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                LcGetPath = ""
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Import Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LcGetPath = ""
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = cultOriginalThread

        Return LcGetPath
    End Function

    ''' <summary>
    ''' Opens a new visible Excel workbook with an "ImportTemplate" sheet whose first row carries
    ''' the same 47 headers that ImportExcelData checks. It fills the sheet with up to ten m_fa rows
    ''' ordered by fa_id, so the result can be edited and imported back. The workbook is left open
    ''' and unsaved. Returns "" on success or the exception message.
    ''' </summary>
    Public Function ExportExcel(ByVal LcPath As String) As String

        Dim cultOriginalThread As _
       Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        ExportExcel = ""
        Try

            ' Switched to en-US for the same reasons as in ImportExcelData, and restored after the
            ' Try.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Dim myDbConnection As New OleDb.OleDbConnection("Provider=VFPOLEDB.4;Data Source=" & LcPath & ";Mode=Share Deny None; Persist Security Info=True;Extended Properties=dBase IV;Collating Sequence=MACHINE")
            Using (myDbConnection)
                Using myDbCommand As OleDbCommand = New OleDbCommand() With {.Connection = myDbConnection}
                    myDbConnection.Open()
                    Dim column As String
                    Dim column1 As String
                    Dim column2 As String
                    Dim column3 As String


                    ' The column list is split into four strings only to keep lines short. Joined,
                    ' they name the 47 columns in template order.
                    column1 = "FA_TAG,FA_DESC,FA_MODEL,GRP_CODE,LOC_CODE,COST_NO,CUSTD_CODE,VEND_CODE,FA_ACQDATE,FA_ACQCOST,FA_PURC,FA_BOOKRATE,SRV_ID,"
                    column2 = "SRV_NEXT,SRV_CONTRACT,SRV_WRTY,PRIVATE_USE,DEPR_MTH,DEPR_RATE,DEPR_RESIDU,DEPR_OWDV,TAX_MTH,TAX_RATE,TAX_RESIDU,TAX_OWDV,"
                    column3 = "FA_LIFE,TRAN_DATE,TRAN_STATUS,TRAN_TYPE,CLASS_CODE,FA_OLDID,STATUS,USER_ID,LAST_UPD,DRCR,AC_NO,DESCR,FA_PURCDATE,"
                    column = "FA_LIFEMTH,FA_ID,SERIALNO,PICFILE,BARCODE,BRAND,COLOR,CONDITION,MANUFACTURER"
                    column = column1 & column2 & column3 & column

                    ' top 10 limits the export to the first ten assets by fa_id.
                    Dim myCommand As New OleDbCommand("select top 10 " & column & "  FROM m_fa order by fa_id", myDbConnection)
                    Dim myReader As OleDbDataReader = myCommand.ExecuteReader

                    Dim srv, srn, fad, fapd, trand As Date

                    Dim oExcel As Microsoft.Office.Interop.Excel.Application
                    Dim oBook As Microsoft.Office.Interop.Excel.Workbook
                    Dim oSheets As Microsoft.Office.Interop.Excel.Sheets
                    Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
                    Dim oRange As Microsoft.Office.Interop.Excel.Range

                    oExcel = New Microsoft.Office.Interop.Excel.ApplicationClass()

                    If oExcel Is Nothing Then
                        MessageBox.Show("Excel is not properly installed!!")
                        Return False
                    End If

                    ' Excel is made visible so the user can work with the workbook once the method
                    ' returns.
                    oExcel.Visible = True
                    oExcel.DisplayAlerts = False
                    oBook = oExcel.Workbooks.Add()

                    oSheets = oBook.Worksheets
                    ' Adds the new sheet before the existing first sheet, renames it, and fetches
                    ' it again by that name before writing.
                    oSheet = CType(oSheets.Add(oSheets(1),
                        Type.Missing, Type.Missing, Type.Missing),
                        Microsoft.Office.Interop.Excel.Worksheet)

                    oSheet.Name = "ImportTemplate"
                    oSheet = CType(oBook.Sheets("ImportTemplate"), Microsoft.Office.Interop.Excel.Worksheet)
                    oSheet.Select()

                    oSheet.Cells(1, 1) = "FA_TAG"
                    oSheet.Cells(1, 2) = "FA_DESC"
                    oSheet.Cells(1, 3) = "FA_MODEL"
                    oSheet.Cells(1, 4) = "GRP_CODE"
                    oSheet.Cells(1, 5) = "LOC_CODE"
                    oSheet.Cells(1, 6) = "COST_NO"
                    oSheet.Cells(1, 7) = "CUSTD_CODE"
                    oSheet.Cells(1, 8) = "VEND_CODE"
                    oSheet.Cells(1, 9) = "FA_ACQDATE"
                    oSheet.Cells(1, 10) = "FA_ACQCOST"
                    oSheet.Cells(1, 11) = "FA_PURC"
                    oSheet.Cells(1, 12) = "FA_BOOKRATE"
                    oSheet.Cells(1, 13) = "SRV_ID"
                    oSheet.Cells(1, 14) = "SRV_NEXT"
                    oSheet.Cells(1, 15) = "SRV_CONTRACT"
                    oSheet.Cells(1, 16) = "SRV_WRTY"
                    oSheet.Cells(1, 17) = "PRIVATE_USE"
                    oSheet.Cells(1, 18) = "DEPR_MTH"
                    oSheet.Cells(1, 19) = "DEPR_RATE"
                    oSheet.Cells(1, 20) = "DEPR_RESIDU"
                    oSheet.Cells(1, 21) = "DEPR_OWDV"
                    oSheet.Cells(1, 22) = "TAX_MTH"
                    oSheet.Cells(1, 23) = "TAX_RATE"
                    oSheet.Cells(1, 24) = "TAX_RESIDU"
                    oSheet.Cells(1, 25) = "TAX_OWDV"
                    oSheet.Cells(1, 26) = "FA_LIFE"
                    oSheet.Cells(1, 27) = "TRAN_DATE"
                    oSheet.Cells(1, 28) = "TRAN_STATUS"
                    oSheet.Cells(1, 29) = "TRAN_TYPE"
                    oSheet.Cells(1, 30) = "CLASS_CODE"
                    oSheet.Cells(1, 31) = "FA_OLDID"
                    oSheet.Cells(1, 32) = "STATUS"
                    oSheet.Cells(1, 33) = "USER_ID"
                    oSheet.Cells(1, 34) = "LAST_UPD"
                    oSheet.Cells(1, 35) = "DRCR"
                    oSheet.Cells(1, 36) = "AC_NO"
                    oSheet.Cells(1, 37) = "DESCR"
                    oSheet.Cells(1, 38) = "FA_PURCDATE"
                    oSheet.Cells(1, 39) = "FA_LIFEMTH"
                    oSheet.Cells(1, 40) = "FA_ID"
                    oSheet.Cells(1, 41) = "SERIALNO"
                    oSheet.Cells(1, 42) = "PICFILE"
                    oSheet.Cells(1, 43) = "BARCODE"
                    oSheet.Cells(1, 44) = "BRAND"
                    oSheet.Cells(1, 45) = "COLOR"
                    oSheet.Cells(1, 46) = "CONDITION"
                    oSheet.Cells(1, 47) = "MANUFACTURER"

                    ' Data rows start at 2, under the header, and i advances once per record read.
                    Dim i As Integer = 2
                    Do While myReader.Read

                        ' Each of the five date columns with a year before 1990 is replaced by
                        ' today's date. The replacement is MM/dd/yyyy text converted back to a
                        ' Date under en-US, so month and day keep their places. last_upd is copied
                        ' as read and is not checked.
                        If myReader("srv_next").year < 1990 Then
                            srn = Format(Now(), "MM/dd/yyyy")
                        Else
                            srn = myReader("srv_next")
                        End If

                        If myReader("srv_wrty").year < 1990 Then
                            srv = Format(Now(), "MM/dd/yyyy")
                        Else
                            srv = myReader("srv_wrty")

                        End If

                        If myReader("fa_acqdate").year < 1990 Then
                            fad = Format(Now(), "MM/dd/yyyy")
                        Else
                            fad = myReader("fa_acqdate")

                        End If

                        If myReader("tran_date").year < 1990 Then
                            trand = Format(Now(), "MM/dd/yyyy")
                        Else
                            trand = myReader("tran_date")

                        End If

                        If myReader("fa_purcdate").year < 1990 Then
                            fapd = Format(Now(), "MM/dd/yyyy")
                        Else
                            fapd = myReader("fa_purcdate")

                        End If

                        oSheet.Cells(i, 1) = myReader("fa_tag")
                        oSheet.Cells(i, 2) = myReader("fa_desc")
                        oSheet.Cells(i, 3) = myReader("fa_model")
                        oSheet.Cells(i, 4) = myReader("grp_code")
                        oSheet.Cells(i, 5) = myReader("loc_code")
                        oSheet.Cells(i, 6) = myReader("cost_no")
                        oSheet.Cells(i, 7) = myReader("custd_code")
                        oSheet.Cells(i, 8) = myReader("vend_code")
                        oSheet.Cells(i, 9) = fad
                        oSheet.Cells(i, 10) = myReader("fa_acqcost")
                        oSheet.Cells(i, 11) = myReader("fa_purc")
                        oSheet.Cells(i, 12) = myReader("fa_bookrate")
                        oSheet.Cells(i, 13) = myReader("srv_id")
                        oSheet.Cells(i, 14) = srn
                        oSheet.Cells(i, 15) = myReader("srv_contract")
                        oSheet.Cells(i, 16) = srv
                        oSheet.Cells(i, 17) = myReader("private_use")
                        oSheet.Cells(i, 18) = myReader("depr_mth")
                        oSheet.Cells(i, 19) = myReader("depr_rate")
                        oSheet.Cells(i, 20) = myReader("depr_residu")
                        oSheet.Cells(i, 21) = myReader("depr_owdv")
                        oSheet.Cells(i, 22) = myReader("tax_mth")
                        oSheet.Cells(i, 23) = myReader("tax_rate")
                        oSheet.Cells(i, 24) = myReader("tax_residu")
                        oSheet.Cells(i, 25) = myReader("tax_owdv")
                        oSheet.Cells(i, 26) = myReader("fa_life")
                        oSheet.Cells(i, 27) = trand
                        oSheet.Cells(i, 28) = myReader("tran_status")
                        oSheet.Cells(i, 29) = myReader("tran_type")
                        oSheet.Cells(i, 30) = myReader("class_code")
                        oSheet.Cells(i, 31) = myReader("fa_oldid")
                        oSheet.Cells(i, 32) = myReader("status")
                        oSheet.Cells(i, 33) = myReader("user_id")
                        oSheet.Cells(i, 34) = myReader("last_upd")
                        oSheet.Cells(i, 35) = myReader("drcr")
                        oSheet.Cells(i, 36) = myReader("ac_no")
                        oSheet.Cells(i, 37) = myReader("descr")
                        oSheet.Cells(i, 38) = fapd
                        oSheet.Cells(i, 39) = myReader("fa_lifemth")
                        oSheet.Cells(i, 40) = myReader("fa_id")
                        oSheet.Cells(i, 41) = myReader("serialno")
                        oSheet.Cells(i, 42) = myReader("picfile")
                        oSheet.Cells(i, 43) = myReader("barcode")
                        oSheet.Cells(i, 44) = myReader("brand")
                        oSheet.Cells(i, 45) = myReader("color")
                        oSheet.Cells(i, 46) = myReader("condition")
                        oSheet.Cells(i, 47) = myReader("manufacturer")

                        i = i + 1

                    Loop

                    ' Runs after all rows are written, so each column is sized to its widest
                    ' value.
                    oSheet.Columns.AutoFit()

                    ' A1 to AU1 covers exactly the 47 header cells: A to Z is 26 columns, and AA
                    ' to AU adds 21.
                    oRange = oSheet.Range("A1", "AU1")


                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

                    oRange.Interior.Color = Color.Blue
                    oRange.Font.Bold = True

                    oRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    oRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    oRange.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

                    myDbConnection.Close()

                End Using

            End Using
        Catch ex As Exception
            ' Any failure, including a database or Excel error, is returned as its message instead
            ' of being thrown.
            ExportExcel = ex.Message
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = cultOriginalThread
    End Function

    ''' <summary>
    ''' Packs two sources into one password-protected archive named backupName plus ".FAB" in
    ''' destinationPath. sourcePathTable goes under the archive folder "table" and sourcePathPicture
    ''' under "images", the two names restoreall reads back. Any exception is written to standard
    ''' error and then rethrown.
    ''' </summary>
    Public Function backupall(ByVal sourcePathTable, ByVal sourcePathPicture, ByVal destinationPath, ByVal backupName)

        Try
            'define zipfile
            Using zip As New Ionic.Zip.ZipFile
                'insert password
                zip.Password = "YOUR_BACKUP_PASSWORD"

                'add folder or files path and sort the name to diferrent div
                zip.AddItem(sourcePathTable, "table")
                zip.AddItem(sourcePathPicture, "images")

                'sort destinationPath
                If destinationPath.ToString().PadLeft(1) = "\" Then
                    destinationPath = destinationPath
                Else
                    destinationPath += "\"
                End If

                'this is declare path and files name
                zip.Save(destinationPath + backupName + ".FAB")
            End Using
        Catch exc1 As Exception

            'something wrong do here!!
            Console.Error.WriteLine("exception: {0}", exc1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Restores a backup made by backupall. It extracts every entry into PackTemp, copies the files
    ''' in its "table" folder to parentpath\co_id and those in "images" to
    ''' parentpath\pictures\co_id, then deletes PackTemp with all its contents. PackTemp is joined
    ''' to the folder names without a separator, so it must end with a backslash.
    ''' </summary>
    Public Sub restoreall(ByVal ZipToUnpack As String, ByVal PackTemp As String, ByVal parentpath As String, ByVal co_id As String)

        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZipToUnpack)
            'extract all files from firs group
            Dim e As Ionic.Zip.ZipEntry
            For Each e In zip
                ' The password must be the same literal that backupall sets. Entries keep their
                ' archive folders when extracted, which is why the table and images subfolders
                ' appear under PackTemp.
                e.ExtractWithPassword(PackTemp, "YOUR_BACKUP_PASSWORD")

            Next

            'copy all table database
            Dim pathTable As String = PackTemp + "table"
            ' GetFiles is not recursive, so only files directly inside the extracted table folder
            ' are copied.
            Dim tables As Array = Directory.GetFiles(pathTable)
            For Each currentfile In tables
                ' File.Copy does not create folders, so parentpath\co_id must already exist. The
                ' True argument overwrites tables that have the same name.
                File.Copy(currentfile, parentpath + "\" + co_id + "\" + Path.GetFileName(currentfile), True)
            Next

            'copy all asset picture
            Dim pathPictures As String = PackTemp + "images"
            Dim pictures As Array = Directory.GetFiles(pathPictures)
            For Each currentfile In pictures
                ' The same rule applies to pictures: parentpath\pictures\co_id must exist, and
                ' files with the same name are overwritten.
                File.Copy(currentfile, parentpath + "\pictures\" + co_id + "\" + Path.GetFileName(currentfile), True)
            Next

            'delete all file in temp directory
            Directory.Delete(PackTemp, True)
        End Using
    End Sub

    ''' <summary>
    ''' Returns whether a key named Excel.Application exists under HKEY_CLASSES_ROOT, where the
    ''' Excel automation class is registered. Only the registration is checked; Excel is not
    ''' started.
    ''' </summary>
    Public Function isExcelInstalled()
        Dim componentsclass As Microsoft.Win32.RegistryKey
        componentsclass = Microsoft.Win32.Registry.ClassesRoot

        Dim ExcelClass As Microsoft.Win32.RegistryKey
        ExcelClass = componentsclass.OpenSubKey("Excel.Application")

        isExcelInstalled = (Not ExcelClass Is Nothing)
    End Function

    ''' <summary>
    ''' Extracts every entry of ZipToUnpack into DirectoryTujuan with no password, so it is meant
    ''' for unprotected archives such as those written by zip below.
    ''' </summary>
    Public Sub restorezip(ByVal ZipToUnpack As String, ByVal DirectoryTujuan As String)
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZipToUnpack)
            Dim e As Ionic.Zip.ZipEntry
            For Each e In zip
                e.Extract(DirectoryTujuan)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Creates ZipTopack plus ".zip" in DestinationPath, holding BackupPath, which may be a file or
    ''' a folder, with no password. Any exception is logged to standard error and rethrown.
    ''' </summary>
    Public Sub zip(ByVal ZipTopack As String, ByVal BackupPath As String, ByVal DestinationPath As String)

        Try
            Dim files As New Ionic.Zip.ZipFile
            Using (files)

                files.AddItem(BackupPath)

                If DestinationPath.ToString().PadLeft(1) = "\" Then
                    DestinationPath = DestinationPath
                Else
                    DestinationPath += "\"
                End If

                files.Save(DestinationPath + ZipTopack + ".zip")
            End Using
        Catch exc1 As Exception

            Console.Error.WriteLine("exception: {0}", exc1)
            Throw
        End Try
    End Sub

End Class
