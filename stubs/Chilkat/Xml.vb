' Stand-in for the Chilkat library's Xml class: only what the update tool calls, handed on to System.Xml.

''' <summary>
''' An XML document with a cursor on one of its elements. LoadXml puts the cursor on the root;
''' NextInTraversal2 moves it through the document depth first.
''' </summary>
Public Class Xml
    Private Current As System.Xml.XmlNode

    Public Function LoadXml(XmlText As String) As Boolean
        Try
            Dim document As New System.Xml.XmlDocument
            document.LoadXml(XmlText)
            Current = document.DocumentElement
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves to the next element in document order: the first child, else the next sibling of
    ''' this element or of the nearest ancestor that has one. Gives False after the last element.
    ''' </summary>
    Public Function NextInTraversal2(Sb As StringBuilder) As Boolean
        If Current Is Nothing Then Return False
        Dim nextElement As System.Xml.XmlNode = Current.SelectSingleNode("*")
        Dim node As System.Xml.XmlNode = Current
        Do While nextElement Is Nothing AndAlso node IsNot Nothing
            nextElement = node.SelectSingleNode("following-sibling::*[1]")
            node = node.ParentNode
        Loop
        If nextElement Is Nothing Then Return False
        Current = nextElement
        Return True
    End Function

    ''' <summary>The tag names from the root down to the current element, joined by "|".</summary>
    Public ReadOnly Property TagPath As String
        Get
            Dim names As New List(Of String)
            Dim node As System.Xml.XmlNode = Current
            Do While TypeOf node Is System.Xml.XmlElement
                names.Insert(0, node.Name)
                node = node.ParentNode
            Loop
            Return String.Join("|", names)
        End Get
    End Property

    Public ReadOnly Property Content As String
        Get
            Return If(Current Is Nothing, "", Current.InnerText)
        End Get
    End Property
End Class

''' <summary>
''' Stand-in for the Chilkat library's StringBuilder, passed to Xml.NextInTraversal2. The walk
''' keeps its place in the Xml's current element, so it holds nothing.
''' </summary>
Public Class StringBuilder
End Class
