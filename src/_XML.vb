Imports System.Xml

Module _XML

    ''' <summary>
    ''' Which part of a node XML_getValueString returns.
    ''' </summary>
    Public Enum XML_Attribut
        InnerText = 0
    End Enum

    ''' <summary>
    ''' The first child element of nParent named nName, or Nothing.
    ''' </summary>
    Public Function XML_getNode(ByVal nParent As XmlNode, ByVal nName As String) As XmlNode
        For Each nNode As XmlNode In nParent.ChildNodes
            If nNode.NodeType = XmlNodeType.Element AndAlso nNode.Name = nName Then Return nNode
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The value of the child element nName of nParent, or nDefault when there is none.
    ''' </summary>
    Public Function XML_getValueString(ByVal nParent As XmlNode, ByVal nName As String, ByVal nAttribut As XML_Attribut, ByVal nDefault As String) As String
        Dim nNode As XmlNode = XML_getNode(nParent, nName)
        If nNode Is Nothing Then Return nDefault
        Return nNode.InnerText
    End Function

End Module
