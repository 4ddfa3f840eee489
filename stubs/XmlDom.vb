' Stand-in for the Microsoft.XMLDOM COM component (MSXML's DOMDocument), which can't be had here:
' a System.Xml document with the MSXML members that the code calls and .NET names otherwise
' (createElement, appendChild, InsertBefore, ChildNodes, createProcessingInstruction bind to
' XmlDocument's own): resolveExternals, loadXML, getElementsByTagName with its Length, and the
' elements' text.
Namespace MSXML2

    <System.Runtime.InteropServices.ProgId("Microsoft.XMLDOM")>
    Public Class DOMDocument
        Inherits Xml.XmlDocument

        Private m_bResolveExternals As Boolean = True

        Public Property resolveExternals As Boolean
            Get
                Return m_bResolveExternals
            End Get
            Set(ByVal value As Boolean)
                m_bResolveExternals = value
                XmlResolver = If(value, New Xml.XmlUrlResolver(), Nothing)
            End Set
        End Property

        ' As in MSXML, text that is not well-formed gives False, not an error.
        Public Shadows Function loadXML(ByVal bstrXML As String) As Boolean
            Try
                MyBase.LoadXml(bstrXML)
                Return True
            Catch ex As Xml.XmlException
                Return False
            End Try
        End Function

        Public Shadows Function getElementsByTagName(ByVal tagName As String) As DOMNodeList
            Dim oList As New DOMNodeList()
            For Each oNode As Xml.XmlNode In MyBase.GetElementsByTagName(tagName)
                oList.Add(oNode)
            Next
            Return oList
        End Function

        Public Overrides Function CreateElement(ByVal prefix As String, ByVal localName As String, ByVal namespaceURI As String) As Xml.XmlElement
            Return New DOMElement(prefix, localName, namespaceURI, Me)
        End Function

    End Class

    Public Class DOMNodeList
        Inherits List(Of Object)

        Public ReadOnly Property Length As Integer
            Get
                Return Count
            End Get
        End Property
    End Class

    Public Class DOMElement
        Inherits Xml.XmlElement

        Public Sub New(ByVal prefix As String, ByVal localName As String, ByVal namespaceURI As String, ByVal doc As Xml.XmlDocument)
            MyBase.New(prefix, localName, namespaceURI, doc)
        End Sub

        Public Property text As String
            Get
                Return InnerText
            End Get
            Set(ByVal value As String)
                InnerText = value
            End Set
        End Property
    End Class

End Namespace
