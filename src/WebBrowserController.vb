Imports System.Runtime.InteropServices

Public Enum MessageBoxResult
    None = 0
    OK = 1
    Cancel = 2
    Yes = 6
    No = 7
End Enum

''' <summary>
''' Routes the message boxes that pages in a WebBrowser show (alert and confirm) through the
''' ShowMessage event, so the program can answer them; an unhandled one is shown as usual.
''' </summary>
<ComVisible(True)>
Public Class WebBrowserController

    Public Class ShowMessageEventArgs
        Inherits EventArgs

        Public ReadOnly Property Message As String
        Public Property Result As MessageBoxResult
        Public Property Handled As Boolean

        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub
    End Class

    Public Event ShowMessage As EventHandler(Of ShowMessageEventArgs)

    Private WithEvents Browser As WebBrowser

    Public Sub New(ByVal browser As WebBrowser)
        Me.Browser = browser
        browser.ObjectForScripting = Me
    End Sub

    Private Sub Browser_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles Browser.DocumentCompleted
        Dim script As HtmlElement = Browser.Document.CreateElement("script")
        script.SetAttribute("text", "window.alert = function (m) { window.external.Answer(String(m)); };" &
                                    "window.confirm = function (m) { return window.external.Answer(String(m)); };")
        Browser.Document.GetElementsByTagName("head")(0).AppendChild(script)
    End Sub

    ''' <summary>Called by the page in place of its message box; True stands for Yes or OK.</summary>
    Public Function Answer(ByVal message As String) As Boolean
        Dim e As New ShowMessageEventArgs(message)
        RaiseEvent ShowMessage(Me, e)
        If Not e.Handled Then
            e.Result = If(MessageBox.Show(message, "", MessageBoxButtons.OKCancel) = DialogResult.OK, MessageBoxResult.OK, MessageBoxResult.Cancel)
        End If
        Return e.Result = MessageBoxResult.Yes OrElse e.Result = MessageBoxResult.OK
    End Function

End Class
