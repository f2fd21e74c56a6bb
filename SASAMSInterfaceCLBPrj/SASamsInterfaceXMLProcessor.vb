Imports System.Xml

''' <summary>
''' Reads values from an interface configuration XML file.
''' </summary>
Public Class SASamsInterfaceXMLProcessor
    Private document As XmlDocument

    Public Sub createDocument()
        document = New XmlDocument
    End Sub

    ''' <summary>
    ''' Loads the file, whose root element rootName names.
    ''' </summary>
    Public Sub getDocument(ByVal fileName As String, ByVal rootName As String)
        document.Load(fileName)
    End Sub

    ''' <summary>
    ''' Returns the text of the first node that the XPath selects, or Nothing when none does.
    ''' </summary>
    Public Function getAnyNodeValue(ByVal xpath As String) As String
        Dim node As XmlNode = document.SelectSingleNode(xpath)
        If node Is Nothing Then
            Return Nothing
        End If
        Return node.InnerText
    End Function
End Class
