''' <summary>
''' Copies an XML input to an output through XmlTextReadWriter, rewriting one attribute value given
''' on the command line. Main registers the change before CopyNodes runs, and it wraps the copy
''' between WriteStartDocument and WriteEndDocument. CopyNodes writes the reader's current node
''' before each Read, so the reader must already sit on a node. Node types missing from its Select
''' Case are not written.
''' </summary>
Public Module Program
    ' Copies input to output through XmlTextReadWriter, changing one attribute value.
    Function Main(ByVal args As String()) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: example <input> <output> <node> <attribute> <old> <new>")
            Return 1
        End If
        Dim rw As New XmlTextReadWriter(args(0), args(1))
        rw.WriteStartDocument(True, "Written by the XmlNetVB example")
        rw.AddAttributeChange(args(2), args(3), args(4), args(5))
        CopyNodes(rw)
        rw.WriteEndDocument()
        Return 0
    End Function

    ' Writes every node from the reader's place to the end of the input.
    Sub CopyNodes(ByVal rw As XmlTextReadWriter)
        Do
            Select Case rw.NodeType
                Case XmlNodeType.Element
                    rw.Writer.WriteStartElement(rw.Reader.Prefix, rw.Reader.LocalName, rw.Reader.NamespaceURI)
                    rw.WriteAttributes(rw.Reader.Name)
                    ' An empty element yields no EndElement node, so it is closed here, which
                    ' produces a self-closing tag.
                    If rw.Reader.IsEmptyElement Then rw.Writer.WriteEndElement()
                Case XmlNodeType.EndElement
                    rw.Writer.WriteFullEndElement()
                Case XmlNodeType.Text
                    rw.Writer.WriteString(rw.Reader.Value)
                Case XmlNodeType.CDATA
                    rw.Writer.WriteCData(rw.Reader.Value)
                Case XmlNodeType.Comment
                    rw.Writer.WriteComment(rw.Reader.Value)
            End Select
        Loop While rw.Read()
    End Sub
End Module
