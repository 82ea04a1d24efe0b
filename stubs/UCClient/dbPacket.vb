' Stand-in for the maker's UCClient library, which can't be had here. A packet is an XML element
' and a field a child element holding text, e.g.
' <Config><Window><Type>WINDOWS</Type><Form>frmContact</Form><Textbox>txtPhone</Textbox></Window></Config>
Imports System.Xml

Public Class dbPacket
    Private ReadOnly m_Element As XmlElement

    Public Sub New()
        Me.New(New XmlDocument().CreateElement("Packet"))
    End Sub

    Friend Sub New(ByVal element As XmlElement)
        m_Element = element
    End Sub

    ''' <summary>
    ''' A field's text. A key such as "Form\Name" names the field Name inside the field Form; a
    ''' missing field reads as sDefault, and setting one makes it.
    ''' </summary>
    Public Property Value(ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        Get
            Dim field As XmlElement = Find(sKey, False)
            If field Is Nothing Then Return sDefault
            Return field.InnerText
        End Get
        Set(ByVal sValue As String)
            Find(sKey, True).InnerText = sValue
        End Set
    End Property

    ''' <summary>
    ''' The packet's entries, each a packet.
    ''' </summary>
    Public ReadOnly Property SubPackets() As List(Of dbPacket)
        Get
            Dim entries As New List(Of dbPacket)
            For Each node As XmlNode In m_Element.ChildNodes
                If TypeOf node Is XmlElement Then entries.Add(New dbPacket(node))
            Next
            Return entries
        End Get
    End Property

    Public ReadOnly Property OuterXml() As String
        Get
            Return m_Element.OuterXml
        End Get
    End Property

    Private Function Find(ByVal sKey As String, ByVal bCreate As Boolean) As XmlElement
        Dim field As XmlElement = m_Element
        For Each sName As String In Split(sKey, "\")
            Dim child As XmlElement = field(sName)
            If child Is Nothing Then
                If Not bCreate Then Return Nothing
                child = field.AppendChild(m_Element.OwnerDocument.CreateElement(sName))
            End If
            field = child
        Next
        Return field
    End Function
End Class

Public Class UCDatabase

    ''' <summary>
    ''' Reads a packet from its XML text; an empty text holds no packet.
    ''' </summary>
    Public Shared Function StringToPacket(ByVal sText As String) As dbPacket
        If Len(sText) = 0 Then Return Nothing
        Dim doc As New XmlDocument
        doc.LoadXml(sText)
        Return New dbPacket(doc.DocumentElement)
    End Function
End Class
