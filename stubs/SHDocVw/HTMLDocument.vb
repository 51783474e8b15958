' Stand-in for the page objects that Internet Explorer hands out late bound (part of the SHDocVw
' stand-in): the document, its elements and its forms, each read from and acted on in chromium
' through Selenium.WebDriver. A lookup that finds nothing gives Nothing, as IE gives null.
Imports OpenQA.Selenium

Namespace SHDocVw

    Public Class HTMLDocument
        Private ReadOnly Browser As InternetExplorer

        Friend Sub New(browser As InternetExplorer)
            Me.Browser = browser
        End Sub

        Friend Function Find(script As String, ParamArray args() As Object) As Object
            Return HTMLElement.Wrap(Browser, Browser.Driver.ExecuteScript(script, args))
        End Function

        Friend Function FindAll(script As String, ParamArray args() As Object) As List(Of Object)
            Dim found As New List(Of Object)
            Dim elements = TryCast(Browser.Driver.ExecuteScript(script, args), IEnumerable)
            If elements IsNot Nothing Then
                For Each element As Object In elements
                    found.Add(HTMLElement.Wrap(Browser, element))
                Next
            End If
            Return found
        End Function

        Public ReadOnly Property Title As String
            Get
                Return Browser.LocationName
            End Get
        End Property

        Public Function Forms(index As Integer) As Object
            Return Find("return document.forms[arguments[0]] || null;", index)
        End Function

        Public Function Links(index As Integer) As Object
            Return Find("return document.links[arguments[0]] || null;", index)
        End Function

        Public Function GetElementById(id As String) As Object
            Return Find("return document.getElementById(arguments[0]);", id)
        End Function

        ''' <summary>document.all: with an id or name, that element; without, the collection.</summary>
        Public ReadOnly Property All(Optional id As Object = Nothing) As Object
            Get
                If id Is Nothing Then Return New ElementCollection(Me)
                Return Item(CStr(id))
            End Get
        End Property

        ''' <summary>
        ''' Gives the element with this id, else the first with this name; where several elements
        ''' share the name, IE's document.all gives a collection of them, while this stub gives only
        ''' the first.
        ''' </summary>
        Friend Function Item(id As String) As Object
            Return Find("return document.getElementById(arguments[0]) || document.getElementsByName(arguments[0])[0] || null;", id)
        End Function

        ''' <summary>
        ''' The list is a snapshot taken when called, as is the one from getElementsByClassName
        ''' below, unlike IE's live collections, which follow later changes to the page.
        ''' </summary>
        Public Function getElementsByTagName(name As String) As List(Of Object)
            Return FindAll("return Array.prototype.slice.call(document.getElementsByTagName(arguments[0]));", name)
        End Function

        Public Function getElementsByClassName(name As String) As List(Of Object)
            Return FindAll("return Array.prototype.slice.call(document.getElementsByClassName(arguments[0]));", name)
        End Function
    End Class

    Public Class ElementCollection
        Private ReadOnly Document As HTMLDocument

        Friend Sub New(document As HTMLDocument)
            Me.Document = document
        End Sub

        Public Function Item(id As Object) As Object
            Return Document.Item(CStr(id))
        End Function
    End Class

    Public Class HTMLElement
        Private ReadOnly Browser As InternetExplorer
        Private ReadOnly Element As IWebElement

        Private Sub New(browser As InternetExplorer, element As IWebElement)
            Me.Browser = browser
            Me.Element = element
        End Sub

        Friend Shared Function Wrap(browser As InternetExplorer, found As Object) As Object
            Dim element = TryCast(found, IWebElement)
            If element Is Nothing Then Return Nothing
            Return New HTMLElement(browser, element)
        End Function

        Private Function Script(code As String, ParamArray args() As Object) As Object
            Dim all As New List(Of Object) From {Element}
            all.AddRange(args)
            Return Browser.Driver.ExecuteScript(code, all.ToArray())
        End Function

        ''' <summary>Clicks as a user would, or through the page where the element can't take a user's click.</summary>
        Public Sub Click()
            Try
                Element.Click()
            Catch ex As ElementNotInteractableException
                Script("arguments[0].click();")
            End Try
            Try
                ' A navigation that the click starts may begin a moment later: give it that moment,
                ' so that the check for a new page waits for the page to load.
                Browser.Driver.ExecuteAsyncScript("setTimeout(arguments[arguments.length - 1], 300);")
            Catch ex As WebDriverException
            End Try
            Browser.PageLoaded()
        End Sub

        Public Sub focus()
            Script("arguments[0].focus();")
        End Sub

        Public WriteOnly Property Value As Object
            Set(value As Object)
                Script("arguments[0].value = arguments[1];", CStr(value))
            End Set
        End Property

        Public WriteOnly Property target As String
            Set(value As String)
                Script("arguments[0].target = arguments[1];", value)
            End Set
        End Property

        Public ReadOnly Property href As String
            Get
                ' Gives the attribute as written in the page, which may be a relative address,
                ' while IE's href gives the full address.
                Return CStr(Script("return arguments[0].getAttribute('href');"))
            End Get
        End Property

        Public ReadOnly Property outerHTML As String
            Get
                Return CStr(Script("return arguments[0].outerHTML;"))
            End Get
        End Property

        Public ReadOnly Property innerText As String
            Get
                Return CStr(Script("return arguments[0].innerText;"))
            End Get
        End Property

        Public ReadOnly Property outerText As String
            Get
                Return innerText
            End Get
        End Property

        ''' <summary>A form's control by name.</summary>
        Public Function Elements(name As String) As Object
            Return Wrap(Browser, Script("return arguments[0].elements[arguments[1]] || null;", name))
        End Function
    End Class

End Namespace
