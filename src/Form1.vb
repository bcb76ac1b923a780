' Runs a small borderless web panel in the lower-right corner of the primary screen that loads a
' page with a channel read from the registry and fades out after a period without the mouse over
' it. On load it stops other instances, navigates, and starts a fade timer. Mouse-over events from
' the page set bStopHiding and restore the opacity. Mouse-out events restart the 15-second fade
' timer. A navigation timer retries the page load until NavigateComplete2 sets bNavigated.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Control
Imports mshtml
Imports System.Threading
Imports Microsoft.Win32

Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set by showForm and read by formHiding on each fade step, so a mouse-over during the fade
    ''' cancels it.
    ''' </summary>
    Private bStopHiding As Boolean = False

    ''' <summary>
    ''' Set once any navigation completes, which stops timerNavigating_Tick from reloading the page.
    ''' </summary>
    Dim bNavigated As Boolean = False
    Dim URL_TO_NAVIGATE As String = "http://www.owp-content.example/owp/owp35d.asp"

    Const HWND_BOTTOM As Integer = 1
    Const SWP_NOACTIVATE As Integer = &H10
    Const SWP_NOOWNERZORDER As Integer = &H200
    Const SWP_SHOWWINDOW As Integer = &H40

    Const SW_SHOWNORMAL As Integer = 1

    Public Const WS_POPUP As Int32 = &H80000000
    Public Const WS_EX_TOPMOST As Int32 = &H8
    Public Const WS_EX_TOOLWINDOW As Int32 = &H80

    Private Declare Sub SetWindowPos Lib "User32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer)
    Private Declare Function ShowWindow Lib "User32" (ByVal hwnd As Long, ByVal nCmdShow As Long) As Long

    ''' <summary>
    ''' The popup style removes the frame, and the tool-window style keeps the form off the taskbar
    ''' and Alt+Tab.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.Style = cp.Style Or WS_POPUP
            cp.ExStyle = cp.ExStyle Or WS_EX_TOPMOST Or WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Added by hand here because this handler has no Handles clause.
        AddHandler AxWebBrowser1.DocumentComplete, AddressOf AxWebBrowser1_DocumentComplete
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Any error from here on is skipped silently, so a failed navigation or process kill does
        ' not stop the form from loading.
        On Error Resume Next

        If PrevInstance() Then
            StopProcesses("OnlineWallpaper")
        End If

        AxWebBrowser1.Width = 250
        AxWebBrowser1.Height = 450




        AxWebBrowser1.RegisterAsDropTarget = False
        AxWebBrowser1.Silent = True

        AxWebBrowser1.Navigate(URL_TO_NAVIGATE & "?channel=" & getRegChannel)

        timerFadeOut.Enabled = True
        ' Placement comes after Navigate, so the page starts loading before the window is moved.
        resettingForm()

    End Sub
    Private Sub timerFadeOut_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerFadeOut.Tick
        ' Disabling first makes each tick a one-shot, and delayedHiding re-arms it.
        timerFadeOut.Enabled = False
        bStopHiding = False
        formHiding()

    End Sub
    Private Sub formHiding()

        Dim fTransparency As Single = 0.7

        ' About 70 steps of 9 ms each lower the opacity from 0.7 to near zero in well under a
        ' second.
        For fTransparency = 0.7 To 0.01 Step -0.01
            If Not bStopHiding Then

                Opacity = fTransparency

                ' DoEvents lets page mouse-over events run inside the loop, and they may set
                ' bStopHiding.
                Application.DoEvents()
                Thread.Sleep(9)
            Else
                bStopHiding = False
                Opacity = 0.7
                Exit Sub
            End If
        Next

    End Sub

    Private Sub AxWebBrowser1_NavigateComplete2(ByVal sender As System.Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event) Handles AxWebBrowser1.NavigateComplete2
        bNavigated = True
        timerNavigating.Enabled = False
    End Sub

    Private Sub AxWebBrowser1_DocumentComplete(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent)
        Dim doc As HTMLDocumentEvents2_Event = AxWebBrowser1.Document
        ' These handlers are added on each DocumentComplete.
        AddHandler doc.onmouseover, AddressOf mouseproc
        AddHandler doc.onmouseout, AddressOf mouseleaveproc
    End Sub

    Private Sub mouseproc(ByVal obj As IHTMLEventObj)
        showForm()
    End Sub
    Private Sub showForm()
        bStopHiding = True
        Opacity = 0.7
    End Sub
    Private Sub mouseleaveproc(ByVal obj As IHTMLEventObj)
        delayedHiding()
    End Sub
    Private Sub delayedHiding()
        timerFadeOut.Enabled = False
        ' Toggling Enabled restarts the countdown, so fading begins 15 s after the latest
        ' mouse-out.
        timerFadeOut.Interval = 15000
        timerFadeOut.Enabled = True
    End Sub
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        showForm()
        delayedHiding()

        Me.TabStop = False
        ' The form goes to the back of the z-order each time it is activated, so it does not cover
        ' other windows.
        Me.SendToBack()

    End Sub
    Private Sub resettingForm()

        Dim formWidth As Long
        Dim formHeight As Long
        Dim formTop As Long
        Dim formLeft As Long


        formWidth = 250
        formHeight = 450

        ' The subtraction uses WS_EX_TOOLWINDOW's value of 128. On a 1920x1080 screen, formTop =
        ' 1080-128-450 = 502 and formLeft = 1920-256 = 1664.
        formTop = Screen.PrimaryScreen.Bounds.Height - WS_EX_TOOLWINDOW - formHeight
        formLeft = Screen.PrimaryScreen.Bounds.Width - 256

        SetWindowPos(Me.Handle.ToInt32, HWND_BOTTOM, formLeft, formTop, formWidth, formHeight, SWP_NOACTIVATE Or SWP_NOOWNERZORDER)

    End Sub
    Public Function PrevInstance() As Boolean

        ' UBound of n processes is n-1, so more than 0 means at least two processes share this
        ' name. Otherwise the function returns False by default.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then Return True

    End Function
    Private Sub AxWebBrowser1_NavigateError(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateErrorEvent) Handles AxWebBrowser1.NavigateError
        ' Cancelling the navigation suppresses the browser's error page.
        e.cancel = True
    End Sub
    Private Sub timerNavigating_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerNavigating.Tick
        If (Not bNavigated) Then
            AxWebBrowser1.Navigate(URL_TO_NAVIGATE & "?channel=" & getRegChannel)
        End If
        ' After the first tick, retries happen every 15 minutes until NavigateComplete2 disables
        ' the timer.
        timerNavigating.Interval = 900000

    End Sub
    Private Sub Form1_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    Private Sub StopProcesses(ByVal processName As String)

        Dim Instance As Process
        For Each Instance In Process.GetProcessesByName(processName)
            If Process.GetCurrentProcess.Id <> Instance.Id Then
                ' CloseMainWindow asks the process to close and returns False when no close
                ' message could be posted. Only in that case is the process killed.
                If Not Instance.CloseMainWindow Then Instance.Kill()
            End If
        Next

    End Sub

    Private Function getRegChannel() As String

        Dim regKey As RegistryKey
        getRegChannel = ""

        'local_machine
        regKey = Registry.LocalMachine.OpenSubKey("Software\Qualevo\OnlineWallpaper")

        If Not regKey Is Nothing Then
            getRegChannel = regKey.GetValue("channel", "")
            regKey.Close()
        End If
        'hkey_current_user
        If "" = getRegChannel Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\Qualevo\OnlineWallpaper")

            If Not regKey Is Nothing Then
                getRegChannel = regKey.GetValue("channel", "")
                regKey.Close()
            End If
        End If

    End Function

End Class
