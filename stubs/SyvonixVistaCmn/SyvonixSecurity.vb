' Stand-in for the SyvonixSecurity part of SyvonixVistaCmn.dll: the HTML elements, and their
' attributes, that the web site lets through. The file is
'   <AllowedElements><Element Name="font"><Attribute Name="color"><Value>red</Value></Attribute>
'   </Element>...</AllowedElements>
' where an attribute with no Value takes any value.
Namespace SyvonixSecurity.XSS

    Public Class AllowedElements
        Private ReadOnly m_Elements As New Specialized.OrderedDictionary()

        Public Sub Load(ByVal FilePath As String)
            Dim Doc As New XmlDocument
            Doc.Load(FilePath)
            m_Elements.Clear()
            For Each Element As XmlElement In Doc.DocumentElement.SelectNodes("Element")
                Dim Attributes As New Hashtable()
                For Each Attribute As XmlElement In Element.SelectNodes("Attribute")
                    Dim Values As New Hashtable()
                    For Each Value As XmlElement In Attribute.SelectNodes("Value")
                        Values(Value.InnerText) = Value.InnerText
                    Next
                    Attributes(Attribute.GetAttribute("Name")) = Values
                Next
                AddHtml(Element.GetAttribute("Name"), Attributes)
            Next
        End Sub

        ''' <summary>Allows the tag with these attributes, each a table of its allowed values.</summary>
        Public Sub AddHtml(ByVal Tag As String, ByVal Attributes As Hashtable)
            m_Elements(Tag) = Attributes
        End Sub

        Public Sub AddHtml(ByVal Tag As String)
            AddHtml(Tag, New Hashtable())
        End Sub

        Public Sub Save(ByVal FilePath As String)
            Dim Doc As New XmlDocument
            Doc.AppendChild(Doc.CreateElement("AllowedElements"))
            For Each Tag As String In m_Elements.Keys
                Dim Element As XmlElement = Doc.CreateElement("Element")
                Element.SetAttribute("Name", Tag)
                Dim Attributes As Hashtable = CType(m_Elements(Tag), Hashtable)
                Dim Names As New Generic.List(Of String)(Attributes.Keys.Cast(Of String)())
                Names.Sort(StringComparer.Ordinal)
                For Each Name As String In Names
                    Dim Attribute As XmlElement = Doc.CreateElement("Attribute")
                    Attribute.SetAttribute("Name", Name)
                    For Each Value As Object In CType(Attributes(Name), Hashtable).Keys
                        Attribute.AppendChild(Doc.CreateElement("Value")).InnerText = CStr(Value)
                    Next
                    Element.AppendChild(Attribute)
                Next
                Doc.DocumentElement.AppendChild(Element)
            Next
            Doc.Save(FilePath)
        End Sub
    End Class

End Namespace
