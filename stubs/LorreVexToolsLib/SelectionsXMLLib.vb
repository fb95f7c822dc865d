' Stand-in for the maker's LorreVexToolsLib SelectionsXMLLib, which no registry serves: reads and
' writes a selections file as section -> item -> field -> value, one element for each, e.g.
' <Selections Writer="..."><POSDetails><POS01><Scanner>True</Scanner></POS01></POSDetails></Selections>
Public Class SelectionsXMLLib

    Public Function ReadSelections(FilePath As String) As Dictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, String)))
        Dim Data As New Dictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, String)))
        Using Reader As New StreamReader(FilePath)
            For Each Section As XElement In XDocument.Load(Reader).Root.Elements
                Dim Items As New SortedDictionary(Of String, SortedDictionary(Of String, String))
                For Each Item As XElement In Section.Elements
                    Items(Item.Name.LocalName) = New SortedDictionary(Of String, String)(Item.Elements.ToDictionary(Function(Field) Field.Name.LocalName, Function(Field) Field.Value))
                Next
                Data(Section.Name.LocalName) = Items
            Next
        End Using
        Return Data
    End Function

    ' Writer names the program that wrote the file; it is kept as the root's Writer attribute.
    Public Sub WriteSelections(Data As Dictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, String))), Writer As String, FilePath As String)
        Dim Root As New XElement("Selections", New XAttribute("Writer", Writer))
        For Each Section In Data
            Dim SectionElement As New XElement(Section.Key)
            For Each Item In Section.Value
                SectionElement.Add(New XElement(Item.Key, Item.Value.Select(Function(Field) New XElement(Field.Key, Field.Value))))
            Next
            Root.Add(SectionElement)
        Next
        Using FileWriter As New StreamWriter(FilePath)
            Root.Save(FileWriter)
        End Using
    End Sub

End Class
