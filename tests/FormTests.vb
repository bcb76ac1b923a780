Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports OnlineWallpaper
Imports Xunit

' Starts the content server stand-in on ServerPort for the tests, and stops it after them.
Public Class ContentServerFixture
    Implements IDisposable

    Public Const ServerPort As Integer = 18123
    Private ReadOnly server As Process = Process.Start("mono", Path.Combine(AppContext.BaseDirectory, "ContentServer.exe") & " " & ServerPort)

    Public Sub New()
        ' Until the server listens, the refused connection throws SocketException, which WaitUntil
        ' counts as not yet ready.
        FormTests.WaitUntil(Function() New TcpClient("127.0.0.1", ServerPort).Connected)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes a class fixture once, after all tests of FormTests have run.
        server.Kill()
    End Sub

End Class

Public Class FormTests
    Implements IClassFixture(Of ContentServerFixture)

    Private Const KeyPath As String = "Software\Qualevo\OnlineWallpaper"
    ''' <summary>
    ''' No server is started on this port, so each request through a proxy here fails.
    ''' </summary>
    Private Const DeadPort As Integer = 18124

    ' Waits up to 20 s for the condition; a refused connection counts as not yet met.
    Friend Shared Sub WaitUntil(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(20)
        Do
            Try
                ' Only SocketException is swallowed; any other exception ends the wait and fails
                ' the test at once.
                If condition() Then Return
            Catch ex As SocketException
            End Try
            If Date.Now > deadline Then Throw New TimeoutException()
            Thread.Sleep(50)
        Loop
    End Sub

    ' A Friend member of Form1, such as a control or a timer.
    Private Shared Function Member(ByVal form As Form1, ByVal name As String) As Object
        Return GetType(Form1).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Private Shared Sub OnFormThread(ByVal form As Form1, ByVal action As MethodInvoker)
        ' Invoke runs the action on the thread that owns the form and blocks until it ends; the
        ' form's controls and timers must be touched there.
        form.Invoke(action)
    End Sub

    ' Runs Form1.Main on its own thread, with the proxy at proxyPort, and closes the form after the test.
    Private Shared Sub WithForm(ByVal proxyPort As Integer, ByVal test As Action(Of Form1))
        ' Set before the form starts, since the download goes through WebClient's default proxy; a
        ' later change affects the next download.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", proxyPort)
        Dim main As New Thread(AddressOf Form1.Main)
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        WaitUntil(Function() Application.OpenForms.Count > 0)
        Dim form As Form1 = Application.OpenForms(0)
        Try
            test(form)
        Finally
            ' Closing the form ends its message loop, so Main returns and Join does not hang, even
            ' after a failed assertion.
            OnFormThread(form, AddressOf form.Close)
            main.Join()
        End Try
    End Sub

    ' Sets the channel in HKLM and HKCU (Nothing: no value) for the test, then puts back what was there.
    Private Shared Sub WithChannels(ByVal machineChannel As String, ByVal userChannel As String, ByVal test As Action)
        Dim roots As RegistryKey() = {Registry.LocalMachine, Registry.CurrentUser}
        Dim channels As String() = {machineChannel, userChannel}
        Dim found(1) As Object
        Dim existed(1) As Boolean
        For i As Integer = 0 To 1
            ' Checked before CreateSubKey creates the key: with no Software\Qualevo in HKLM,
            ' existed(0) is False and the whole tree is deleted afterwards.
            existed(i) = roots(i).OpenSubKey("Software\Qualevo") IsNot Nothing
            Using key As RegistryKey = roots(i).CreateSubKey(KeyPath)
                found(i) = key.GetValue("channel")
                SetChannel(key, channels(i))
            End Using
        Next
        Try
            test()
        Finally
            For i As Integer = 0 To 1
                If Not existed(i) Then
                    roots(i).DeleteSubKeyTree("Software\Qualevo")
                Else
                    Using key As RegistryKey = roots(i).CreateSubKey(KeyPath)
                        ' Example: an HKCU channel news changed to user-channel for the test is
                        ' set back to news; a Nothing in found deletes the value.
                        SetChannel(key, found(i))
                    End Using
                End If
            Next
        End Try
    End Sub

    Private Shared Sub SetChannel(ByVal key As RegistryKey, ByVal channel As Object)
        ' False lets a missing value be deleted without an exception.
        If channel Is Nothing Then key.DeleteValue("channel", False) Else key.SetValue("channel", channel)
    End Sub

    ' Started as the README starts it, up to the SetWindowPos call that Mono prints for the panel.
    Private Shared Function StartProgram(ByRef placement As String) As Process
        Dim info As New ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "OnlineWallpaper"), "OnlineWallpaper.exe")
        info.WorkingDirectory = AppContext.BaseDirectory
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & ContentServerFixture.ServerPort
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Dim program As Process = Process.Start(info)
        Do
            placement = program.StandardError.ReadLine()
        Loop Until placement Is Nothing OrElse placement.StartsWith("SetWindowPos")
        Return program
    End Function

    <Fact>
    Public Sub PanelShowsAndASecondStartEndsTheFirst()
        Dim placement As String = Nothing
        Dim first As Process = StartProgram(placement)
        Dim second As Process = Nothing
        Try
            Assert.Contains("[1664,502x250,450]", placement)
            second = StartProgram(placement)
            ' The first instance must exit within 20 s of the second starting, while the second
            ' keeps running.
            Assert.True(first.WaitForExit(20000))
            Assert.False(second.HasExited)
        Finally
            For Each program As Process In {first, second}
                If program IsNot Nothing AndAlso Not program.HasExited Then program.Kill()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub PanelShowsThePageForTheUsersChannel()
        WithChannels(Nothing, "user-channel",
            Sub() WithForm(ContentServerFixture.ServerPort,
                Sub(form) WaitUntil(Function() Member(form, "AxWebBrowser1").Text.Contains("channel user-channel<"))))
    End Sub

    <Fact>
    Public Sub MachineChannelWinsAndAnEmptyOneFallsBack()
        ' getRegChannel is not public, so it is invoked by reflection on a form that is never
        ' shown.
        Dim getRegChannel As MethodInfo = GetType(Form1).GetMethod("getRegChannel", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim form As New Form1()
        WithChannels("machine", "user", Sub() Assert.Equal("machine", getRegChannel.Invoke(form, Nothing)))
        WithChannels("", "user", Sub() Assert.Equal("user", getRegChannel.Invoke(form, Nothing)))
        WithChannels(Nothing, Nothing, Sub() Assert.Equal("", getRegChannel.Invoke(form, Nothing)))
        ' A channel that is set from outside, as the README sets it, is read at the next call.
        WithChannels(Nothing, "user",
            Sub()
                ' This call reads user before the file changes, so the next one must read the
                ' registry again to give news.
                getRegChannel.Invoke(form, Nothing)
                ' Writes Mono's stored values for the HKCU key directly, under lower-case key
                ' names, instead of through RegistryKey.
                File.WriteAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono/registry/CurrentUser/software/qualevo/onlinewallpaper/values.xml"),
                    "<values><value name=""channel"" type=""string"">news</value></values>")
                Assert.Equal("news", getRegChannel.Invoke(form, Nothing))
            End Sub)
    End Sub

    <Fact>
    Public Sub NavigationIsRetriedUntilAPageLoads()
        WithForm(DeadPort,
            Sub(form)
                Dim browser As Object = Member(form, "AxWebBrowser1")
                Dim timer As Object = Member(form, "timerNavigating")
                Thread.Sleep(2000)
                ' The stub shows the error message unless a NavigateError handler sets cancel, so
                ' empty text means the form cancelled it.
                Assert.Equal("", browser.Text)
                Assert.True(timer.Enabled)
                ' While pages fail, navigation is retried every 30000 ms, that is 30 s.
                Assert.Equal(30000, timer.Interval)
                WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", ContentServerFixture.ServerPort)
                ' A 100 ms interval brings the next retry, now through the working proxy, almost
                ' at once.
                OnFormThread(form, Sub() timer.Interval = 100)
                WaitUntil(Function() browser.Text <> "")
                Assert.False(timer.Enabled)
                ' Once a page loads the timer stops and holds 900000 ms, that is 15 minutes.
                Assert.Equal(900000, timer.Interval)
            End Sub)
    End Sub

    <Fact>
    Public Sub PanelFadesComesBackOnHoverAndFadesAfterTheMouseLeaves()
        WithForm(ContentServerFixture.ServerPort,
            Sub(form)
                Dim timer As Object = Member(form, "timerFadeOut")
                Assert.Equal(30000, timer.Interval)
                Dim browser As Object = FadeOnceThePageLoads(form)
                WaitUntil(Function() form.Opacity < 0.05)
                ' The stub passes OnMouseEnter on as the document's onmouseover; opacity is
                ' compared to 0.7 to two decimal places.
                OnFormThread(form, Sub() MouseEvent(browser, "OnMouseEnter"))
                Assert.Equal(0.7, form.Opacity, 2)
                OnFormThread(form, Sub() MouseEvent(browser, "OnMouseLeave"))
                ' Leaving re-enables the fade timer at 15000 ms, half the first 30000 ms delay.
                Assert.True(timer.Enabled)
                Assert.Equal(15000, timer.Interval)
            End Sub)
    End Sub

    <Fact>
    Public Sub HoverDuringAFadeStopsItAtSeventyPercent()
        WithForm(ContentServerFixture.ServerPort,
            Sub(form)
                Dim browser As Object = FadeOnceThePageLoads(form)
                WaitUntil(Function() form.Opacity < 0.5)
                OnFormThread(form, Sub() MouseEvent(browser, "OnMouseEnter"))
                ' Leaves time for a fade that was not stopped to lower the opacity below 0.7.
                Thread.Sleep(1500)
                Assert.Equal(0.7, form.Opacity, 2)
            End Sub)
    End Sub

    ' Waits for the page's document, then lets the fade start at once; returns the browser control.
    Private Shared Function FadeOnceThePageLoads(ByVal form As Form1) As Object
        Dim browser As Object = Member(form, "AxWebBrowser1")
        ' The stub sets Document only after a successful download, and hover reaches the form only
        ' through that document's events.
        WaitUntil(Function() browser.Document IsNot Nothing)
        ' Done on the form thread, so the fade begins about 100 ms later rather than after 30 s.
        OnFormThread(form, Sub() Member(form, "timerFadeOut").Interval = 100)
        Return browser
    End Function

    Private Shared Sub MouseEvent(ByVal browser As Control, ByVal name As String)
        ' OnMouseEnter and OnMouseLeave are protected, so reflection reaches them; Invoke still
        ' runs the stub's override.
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(browser, {EventArgs.Empty})
    End Sub

End Class
