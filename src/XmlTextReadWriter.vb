' Copies an XML file through an XmlTextReader into an indented XmlTextWriter, rewriting chosen
' attribute values on the way. Each constructor opens the output and calls InitializeComponents,
' which builds a case-sensitive change table, opens the reader and moves it to the first content
' node. The caller loops on Read and writes nodes through Writer. For an element it calls
' WriteAttributes, which swaps in values registered earlier with AddAttributeChange.
' WriteEndDocument closes both sides and, when the output is a temp file, copies it over the
' input.
Imports System
Imports System.Xml
Imports System.Data
Imports System.IO

Public Class XmlTextReadWriter
    Private m_reader As XmlTextReader
    Private m_writer As XmlTextWriter
    ''' <summary>
    ''' When True, WriteEndDocument copies the temp file over the input and then deletes it.
    ''' </summary>
    Protected m_ReplaceFile As Boolean = False
    ''' <summary>
    ''' This is a relative path, so the temp file is created in the current working directory.
    ''' </summary>
    Protected m_tempOutputFile As String = "__temp.xml"

    Protected m_InputFile As String
    Protected m_OutputStream As Stream
    Protected m_tableOfChanges As DataTable

#Region "Properties"
    Public ReadOnly Property Reader() As XmlTextReader
        Get
            Return m_reader
        End Get
    End Property
    Public ReadOnly Property Writer() As XmlTextWriter
        Get
            Return m_writer
        End Get
    End Property

    Public ReadOnly Property NodeType() As XmlNodeType
        Get
            Return m_reader.NodeType
        End Get
    End Property
#End Region
    Sub New(ByVal inputFile As String)
        m_InputFile = inputFile
        m_ReplaceFile = True
        m_OutputStream = New System.IO.FileStream(m_tempOutputFile, FileMode.Create)
        ' The output file is closed again when the input cannot be read, so it is not left locked.
        Try
            InitializeComponents()
        Catch
            m_OutputStream.Close()
            Throw
        End Try
    End Sub

    Sub New(ByVal inputFile As String, ByVal outputFile As String)
        m_InputFile = inputFile
        ' Full paths catch one file named two ways, such as "a.xml" and ".\a.xml". FileMode.Create
        ' would empty the input before the reader opens it.
        If Path.GetFullPath(inputFile) = Path.GetFullPath(outputFile) Then
            outputFile = m_tempOutputFile
            m_ReplaceFile = True
        End If
        m_OutputStream = New System.IO.FileStream(outputFile, FileMode.Create)
        ' The output file is closed again when the input cannot be read, so it is not left locked.
        Try
            InitializeComponents()
        Catch
            m_OutputStream.Close()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' m_ReplaceFile stays False here. The writer's Close in WriteEndDocument also closes this
    ''' caller's stream.
    ''' </summary>
    Sub New(ByVal inputFile As String, ByVal outputStream As System.IO.Stream)
        m_InputFile = inputFile
        m_OutputStream = outputStream
        InitializeComponents()
    End Sub

    Public Sub WriteStartDocument()
        m_writer.WriteStartDocument()
        m_writer.WriteComment(String.Format("ModIfied: {0}", DateTime.Now.ToString))
    End Sub

    Public Sub WriteStartDocument(ByVal defComment As Boolean, ByVal comment As String)
        m_writer.WriteStartDocument()
        If defComment Then
            m_writer.WriteComment(String.Format("ModIfied: {0}", DateTime.Now.ToString))
        End If
        ' In VB, Nothing compares equal to "", so both a null and an empty comment write nothing.
        If (comment <> Nothing) And (comment <> "") Then
            m_writer.WriteComment(comment)

        End If
    End Sub

    Public Function Read() As Boolean
        Return m_reader.Read()
    End Function

    ''' <summary>
    ''' This is the last call. Closing the writer before the copy flushes the temp file and releases
    ''' it.
    ''' </summary>
    Public Sub WriteEndDocument()
        m_writer.WriteEndDocument()
        m_reader.Close()
        m_writer.Close()
        If (m_ReplaceFile) Then
            System.IO.File.Copy(m_tempOutputFile, m_InputFile, True)
            System.IO.File.Delete(m_tempOutputFile)
        End If

    End Sub

    ''' <summary>
    ''' Duplicate rows are accepted, but WriteAttributes uses only the first match.
    ''' </summary>
    Public Sub AddAttributeChange(ByVal node As String, ByVal attrib As String, ByVal oldVal As String, ByVal NewVal As String)
        Dim row As DataRow
        row = m_tableOfChanges.NewRow
        row("Node") = node
        row("Attribute") = attrib
        row("OldValue") = oldVal
        row("NewValue") = NewVal
        m_tableOfChanges.Rows.Add(row)
        m_tableOfChanges.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Call this while the reader is on an element, after writing its start tag. For example, after
    ''' AddAttributeChange("item","id","1","2"), the tag &lt;item id="1"&gt; is written as id="2",
    ''' while id="3" passes through unchanged.
    ''' </summary>
    Public Sub WriteAttributes(ByVal nodeName As String)
        If m_reader.HasAttributes = True Then
            Dim dv As DataView
            dv = New DataView(Me.m_tableOfChanges)
            dv.RowFilter = "Node='" + Replace(nodeName, "'", "''") + "'"
            While m_reader.MoveToNextAttribute
                m_writer.WriteStartAttribute(m_reader.Prefix, m_reader.LocalName, m_reader.NamespaceURI)
                Dim r() As DataRow
                Dim row As DataRow
                ' Single quotes are doubled so a name or value containing one stays a valid
                ' DataTable filter literal. Rows match on node, attribute name and old value, and
                ' the first match wins.
                r = m_tableOfChanges.Select(dv.RowFilter + " AND Attribute='" + Replace(m_reader.LocalName, "'", "''") + "' AND OldValue='" + Replace(m_reader.Value, "'", "''") + "'")
                If (r.Length > 0) Then
                    row = r(0)
                    m_writer.WriteString(row("NewValue").ToString)
                Else
                    ' With no matching row, the attribute is copied as read.
                    m_writer.WriteString(m_reader.Value)

                End If
                m_writer.WriteEndAttribute()
            End While
        End If
        ' This returns the reader from the attributes to the element, so the next Read moves past
        ' the element.
        m_reader.MoveToElement()        'goes back to original element
    End Sub

    Protected Sub InitializeComponents()
        m_tableOfChanges = New DataTable
        m_tableOfChanges.CaseSensitive = True
        m_tableOfChanges.Columns.Add(New DataColumn("Node", GetType(String)))
        m_tableOfChanges.Columns.Add(New DataColumn("Attribute", GetType(String)))
        m_tableOfChanges.Columns.Add(New DataColumn("OldValue", GetType(String)))
        m_tableOfChanges.Columns.Add(New DataColumn("NewValue", GetType(String)))

        m_reader = New XmlTextReader(m_InputFile)
        m_writer = New XmlTextWriter(m_OutputStream, Nothing)

        m_reader.WhitespaceHandling = WhitespaceHandling.None
        m_writer.Formatting = Formatting.Indented
        Try
            m_reader.Read()
            m_reader.MoveToContent()
        Catch
            m_reader.Close()
            Throw
        End Try
    End Sub
End Class
