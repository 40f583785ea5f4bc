' Stand-in for the COM class Msxml2.DOMDocument (no COM here): an XML document over System.Xml that loads, selects
' nodes by XPath, edits their text, removes children and saves. CreateObject("Msxml2.DOMDocument") makes it.
Imports System.Xml

Namespace Global.Msxml2
    <System.Runtime.InteropServices.ProgId("Msxml2.DOMDocument")>
    Public Class DOMDocument
        Inherits XMLDOMNode

        Public Sub New()
            MyBase.New(New XmlDocument())
        End Sub

        Private ReadOnly Property Document As XmlDocument
            Get
                Return CType(Node, XmlDocument)
            End Get
        End Property

        Public Function Load(path As String) As Boolean
            Try
                Document.Load(path)
                Return True
            Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is IO.IOException
                Return False
            End Try
        End Function

        Public Function LoadXML(xml As String) As Boolean
            Try
                Document.LoadXml(xml)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        Public Sub Save(path As String)
            Document.Save(path)
        End Sub

        Public ReadOnly Property documentElement As XMLDOMNode
            Get
                Return XMLDOMNode.Wrap(Document.DocumentElement)
            End Get
        End Property

        Public Function createElement(tagName As String) As XMLDOMNode
            Return XMLDOMNode.Wrap(Document.CreateElement(tagName))
        End Function
    End Class

    ''' <summary>A node of a DOMDocument.</summary>
    Public Class XMLDOMNode
        Protected ReadOnly Node As XmlNode

        Protected Sub New(n As XmlNode)
            Node = n
        End Sub

        Friend Shared Function Wrap(n As XmlNode) As XMLDOMNode
            If n Is Nothing Then Return Nothing
            Return New XMLDOMNode(n)
        End Function

        Public ReadOnly Property nodeName As String
            Get
                Return Node.Name
            End Get
        End Property

        Public Property text As String
            Get
                Return Node.InnerText
            End Get
            Set(value As String)
                Node.InnerText = value
            End Set
        End Property

        Public ReadOnly Property xml As String
            Get
                Return Node.OuterXml
            End Get
        End Property

        ''' <summary>
        ''' Here the expression is always read as XPath by System.Xml, whereas MSXML 3.0, which the
        ''' version-independent ProgId Msxml2.DOMDocument gives, reads it as an XSL Pattern until
        ''' its SelectionLanguage property is set to XPath.
        ''' </summary>
        Public Function selectSingleNode(xpath As String) As XMLDOMNode
            Return Wrap(Node.SelectSingleNode(xpath))
        End Function

        Public Function removeChild(child As XMLDOMNode) As XMLDOMNode
            Return Wrap(Node.RemoveChild(child.Node))
        End Function

        Public Function appendChild(child As XMLDOMNode) As XMLDOMNode
            Return Wrap(Node.AppendChild(child.Node))
        End Function
    End Class
End Namespace
