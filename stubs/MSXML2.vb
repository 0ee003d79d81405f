' Stand-in for MSXML 4.0 (MSXML2), the COM XML parser: only the members GaldaLio calls, over System.Xml.
Imports System.Xml

Namespace MSXML2

    Public Class DOMDocument40
        Private ReadOnly xdoc As New XmlDocument

        Public ReadOnly Property parseError As New IXMLDOMParseError

        Public Function loadXML(ByVal bstrXML As String) As Boolean
            Try
                xdoc.LoadXml(bstrXML)
                parseError.Set(0, "")
                Return True
            Catch ex As XmlException
                ' errorCode and reason come from the .NET XmlException, so they differ from
                ' MSXML's own codes and texts; only zero versus nonzero matches.
                parseError.Set(ex.HResult, ex.Message)
                Return False
            End Try
        End Function

        Public Function getElementsByTagName(ByVal tagName As String) As IXMLDOMNodeList
            Return New IXMLDOMNodeList(xdoc.GetElementsByTagName(tagName))
        End Function
    End Class

    Public Class IXMLDOMParseError
        Public ReadOnly Property errorCode As Integer
        Public ReadOnly Property reason As String

        Friend Sub [Set](ByVal code As Integer, ByVal text As String)
            _errorCode = code
            _reason = text
        End Sub
    End Class

    Public Class IXMLDOMNodeList
        Private ReadOnly nodes As XmlNodeList

        Friend Sub New(ByVal list As XmlNodeList)
            nodes = list
        End Sub

        Public ReadOnly Property length As Integer
            Get
                Return nodes.Count
            End Get
        End Property

        Public Function item(ByVal index As Integer) As IXMLDOMNode
            Return New IXMLDOMNode(nodes(index))
        End Function
    End Class

    Public Class IXMLDOMNode
        Private ReadOnly node As XmlNode

        Friend Sub New(ByVal xnode As XmlNode)
            node = xnode
        End Sub

        Public ReadOnly Property text As String
            Get
                Return node.InnerText
            End Get
        End Property
    End Class
End Namespace
