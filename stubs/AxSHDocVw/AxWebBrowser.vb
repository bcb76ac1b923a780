' Stand-in for the Internet Explorer control (AxSHDocVw, mshtml), a renderer: there is no ActiveX or COM under
' Mono. It loads the page over HTTP and shows it as plain text; its document raises the mouse events.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Net
Imports System.Threading.Tasks
Imports System.Windows.Forms

Public Class DWebBrowserEvents2_NavigateComplete2Event
End Class

Public Class DWebBrowserEvents2_DocumentCompleteEvent
End Class

Public Class DWebBrowserEvents2_NavigateErrorEvent
    Public cancel As Boolean
End Class

Public Delegate Sub DWebBrowserEvents2_NavigateComplete2EventHandler(ByVal sender As Object, ByVal e As DWebBrowserEvents2_NavigateComplete2Event)
Public Delegate Sub DWebBrowserEvents2_DocumentCompleteEventHandler(ByVal sender As Object, ByVal e As DWebBrowserEvents2_DocumentCompleteEvent)
Public Delegate Sub DWebBrowserEvents2_NavigateErrorEventHandler(ByVal sender As Object, ByVal e As DWebBrowserEvents2_NavigateErrorEvent)

Public Class AxWebBrowser
    Inherits Label
    Implements ISupportInitialize

    Private htmlDocument As mshtml.HTMLDocumentClass

    Public Event NavigateComplete2 As DWebBrowserEvents2_NavigateComplete2EventHandler
    Public Event DocumentComplete As DWebBrowserEvents2_DocumentCompleteEventHandler
    Public Event NavigateError As DWebBrowserEvents2_NavigateErrorEventHandler

    Public Property OcxState As AxHost.State
    Public Property RegisterAsDropTarget As Boolean
    ''' <summary>
    ''' Silent is only stored here; the Internet Explorer control uses it to suppress dialog boxes.
    ''' </summary>
    Public Property Silent As Boolean

    Public Sub New()
        ForeColor = Color.Black
    End Sub

    Public ReadOnly Property Document As Object
        Get
            Return htmlDocument
        End Get
    End Property

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    ' Loads the page in the background; the events come on the control's own thread.
    Public Sub Navigate(ByVal URL As String)
        Task.Run(Function() New WebClient().DownloadString(URL)).ContinueWith(
            Sub(download) BeginInvoke(New Action(Of Task(Of String))(AddressOf PageLoaded), download))
    End Sub

    Private Sub PageLoaded(ByVal download As Task(Of String))
        If download.Exception Is Nothing Then
            RaiseEvent NavigateComplete2(Me, New DWebBrowserEvents2_NavigateComplete2Event())
            Text = download.Result
            ' The document is a fresh empty object, not a parse of the downloaded page as in
            ' mshtml; it serves only the mouse events below.
            htmlDocument = New mshtml.HTMLDocumentClass()
            RaiseEvent DocumentComplete(Me, New DWebBrowserEvents2_DocumentCompleteEvent())
        Else
            Dim args As New DWebBrowserEvents2_NavigateErrorEvent()
            RaiseEvent NavigateError(Me, args)
            If Not args.cancel Then Text = download.Exception.InnerException.Message
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        If htmlDocument IsNot Nothing Then htmlDocument.RaiseMouseEvent(True)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If htmlDocument IsNot Nothing Then htmlDocument.RaiseMouseEvent(False)
    End Sub

End Class

Namespace Global.mshtml

    Public Interface IHTMLEventObj
    End Interface

    Public Delegate Sub HTMLDocumentEvents2_onmouseoverEventHandler(ByVal pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onmouseoutEventHandler(ByVal pEvtObj As IHTMLEventObj)

    Public Interface HTMLDocumentEvents2_Event
        Event onmouseover As HTMLDocumentEvents2_onmouseoverEventHandler
        Event onmouseout As HTMLDocumentEvents2_onmouseoutEventHandler
    End Interface

    Public Class HTMLDocumentClass
        Implements HTMLDocumentEvents2_Event

        Public Event onmouseover As HTMLDocumentEvents2_onmouseoverEventHandler Implements HTMLDocumentEvents2_Event.onmouseover
        Public Event onmouseout As HTMLDocumentEvents2_onmouseoutEventHandler Implements HTMLDocumentEvents2_Event.onmouseout

        Friend Sub RaiseMouseEvent(ByVal over As Boolean)
            ' Handlers receive Nothing for pEvtObj, whereas mshtml passes an event object.
            If over Then RaiseEvent onmouseover(Nothing) Else RaiseEvent onmouseout(Nothing)
        End Sub

    End Class

End Namespace
