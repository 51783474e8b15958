Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Delegate Sub WebBrowserNewWindow2EventHandler(ByVal sender As Object, ByVal e As WebBrowserNewWindow2EventArgs)

''' <summary>The page's request for a new window: set ppDisp to the browser that should load it, or Cancel.</summary>
Public Class WebBrowserNewWindow2EventArgs
    Inherits CancelEventArgs

    Public Property ppDisp As Object

    Public Sub New(ByVal ppDisp As Object, ByVal cancel As Boolean)
        MyBase.New(cancel)
        Me.ppDisp = ppDisp
    End Sub
End Class

''' <summary>
''' A WebBrowser that also reports the browser's NewWindow2 event, so that a popup can be loaded in
''' a control the program chooses.
''' </summary>
Public Class ExWebBrowser
    Inherits System.Windows.Forms.WebBrowser

    Private cookie As AxHost.ConnectionPointCookie

    Public Event NewWindow2 As WebBrowserNewWindow2EventHandler

    ''' <summary>The browser's automation object, which a popup is handed to load into this control.</summary>
    Public ReadOnly Property Application As Object
        Get
            Return Me.ActiveXInstance.Application
        End Get
    End Property

    Public Property RegisterAsBrowser As Boolean
        Get
            Return Me.ActiveXInstance.RegisterAsBrowser
        End Get
        Set(ByVal value As Boolean)
            Me.ActiveXInstance.RegisterAsBrowser = value
        End Set
    End Property

    Protected Overrides Sub CreateSink()
        MyBase.CreateSink()
        cookie = New AxHost.ConnectionPointCookie(Me.ActiveXInstance, New EventSink(Me), GetType(DWebBrowserEvents2))
    End Sub

    Protected Overrides Sub DetachSink()
        If cookie IsNot Nothing Then
            cookie.Disconnect()
            cookie = Nothing
        End If
        MyBase.DetachSink()
    End Sub

    Protected Overridable Sub OnNewWindow2(ByVal e As WebBrowserNewWindow2EventArgs)
        RaiseEvent NewWindow2(Me, e)
    End Sub

    <ComImport(), Guid("34A715A0-6587-11D0-924A-0020AFC7AC4D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface DWebBrowserEvents2
        <DispId(251)>
        Sub NewWindow2(<[In](), Out(), MarshalAs(UnmanagedType.IDispatch)> ByRef ppDisp As Object, <[In](), Out()> ByRef Cancel As Boolean)
    End Interface

    ''' <summary>Receives the browser's events and passes NewWindow2 on to the control.</summary>
    <ClassInterface(ClassInterfaceType.None)>
    Private Class EventSink
        Inherits StandardOleMarshalObject
        Implements DWebBrowserEvents2

        Private ReadOnly owner As ExWebBrowser

        Public Sub New(ByVal owner As ExWebBrowser)
            Me.owner = owner
        End Sub

        Public Sub NewWindow2(ByRef ppDisp As Object, ByRef Cancel As Boolean) Implements DWebBrowserEvents2.NewWindow2
            Dim e As New WebBrowserNewWindow2EventArgs(ppDisp, Cancel)
            owner.OnNewWindow2(e)
            ppDisp = e.ppDisp
            Cancel = e.Cancel
        End Sub
    End Class

End Class
