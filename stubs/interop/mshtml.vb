' Stand-in for the mshtml (MSHTML COM) interfaces: only the members the program calls. Nothing implements them here,
' because the WebBrowser under Mono has no engine (its Document stays Nothing, so the DOM code never runs).
Namespace Global.mshtml
    ''' <summary>
    ''' These are plain .NET interfaces without the ComImport and Guid attributes of the real mshtml
    ''' interop interfaces, so a COM document object could not be cast to them.
    ''' </summary>
    Public Interface IHTMLElement
        Property className As String
        Property id As String
        ReadOnly Property tagName As String
        Property innerHTML As String
        Property innerText As String
        Property outerHTML As String
        ReadOnly Property parentElement As IHTMLElement
        ReadOnly Property all As Object
        Function getAttribute(attributeName As String, Optional lFlags As Integer = 0) As Object
        Sub setAttribute(attributeName As String, attributeValue As Object, Optional lFlags As Integer = 1)
    End Interface

    Public Interface IHTMLBodyElement
        Function createTextRange() As IHTMLTxtRange
    End Interface

    Public Interface IHTMLTxtRange
        ReadOnly Property htmlText As String
        Property text As String
        Function parentElement() As IHTMLElement
        Sub pasteHTML(html As String)
        Sub collapse(Optional start As Boolean = True)
        Function expand(unit As String) As Boolean
        Function findText(searchString As String, Optional count As Integer = 1073741823, Optional flags As Integer = 0) As Boolean
        Sub moveToElementText(element As IHTMLElement)
        Sub moveToPoint(x As Integer, y As Integer)
        Sub scrollIntoView(Optional fStart As Boolean = True)
        Sub [select]()
        Function moveStart(unit As String, Optional count As Integer = 1) As Integer
        Function moveEnd(unit As String, Optional count As Integer = 1) As Integer
    End Interface

    Public Interface IHTMLSelectionObject
        ReadOnly Property type As String
        Function createRange() As Object
        Sub empty()
    End Interface

    Public Interface IHTMLStyleSheet
        Property cssText As String
    End Interface

    Public Interface IHTMLStyleSheet2
        Property cssText As String
    End Interface

    Public Interface IHTMLStyleSheetsCollection
        ReadOnly Property length As Integer
    End Interface

    Public Interface IHTMLScriptElement
        Property text As String
        Property src As String
        Property type As String
    End Interface

    Public Interface IHTMLDocument2
        ReadOnly Property body As IHTMLElement
        Property title As String
        ReadOnly Property images As Object
        ReadOnly Property selection As IHTMLSelectionObject
        ReadOnly Property styleSheets As IHTMLStyleSheetsCollection
        Function createStyleSheet(Optional bstrHref As String = "", Optional lIndex As Integer = -1) As IHTMLStyleSheet
    End Interface

    Public Interface IHTMLEventObj
        ReadOnly Property srcElement As IHTMLElement
        ReadOnly Property button As Integer
        ReadOnly Property clientX As Integer
        ReadOnly Property clientY As Integer
        ReadOnly Property x As Integer
        ReadOnly Property y As Integer
        ReadOnly Property keyCode As Integer
        ReadOnly Property ctrlKey As Boolean
        ReadOnly Property shiftKey As Boolean
        ReadOnly Property altKey As Boolean
        ReadOnly Property type As String
        Property returnValue As Object
        Property cancelBubble As Boolean
    End Interface

    Public Delegate Sub HTMLDocumentEvents2_onclickEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_ondblclickEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onmousedownEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onselectionchangeEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onkeypressEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onkeyupEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_ondragstartEventHandler(pEvtObj As IHTMLEventObj)

    ''' <summary>
    ''' The real mshtml event interface is bound to the COM connection point by ComEventInterface
    ''' and an event provider class; this stub has neither, so adding a handler to any of these
    ''' events needs a class that implements them.
    ''' </summary>
    Public Interface HTMLDocumentEvents2_Event
        Event onclick As HTMLDocumentEvents2_onclickEventHandler
        Event ondblclick As HTMLDocumentEvents2_ondblclickEventHandler
        Event onmousedown As HTMLDocumentEvents2_onmousedownEventHandler
        Event onselectionchange As HTMLDocumentEvents2_onselectionchangeEventHandler
        Event onkeypress As HTMLDocumentEvents2_onkeypressEventHandler
        Event onkeyup As HTMLDocumentEvents2_onkeyupEventHandler
        Event ondragstart As HTMLDocumentEvents2_ondragstartEventHandler
    End Interface
End Namespace
