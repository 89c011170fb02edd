Imports System.Data

''' <summary>
''' Reads from the file named at construction and opens a fresh XmlReader on every call, closing it
''' in a Finally.
''' </summary>
Public Class xmlAdapter
    Private m_filename As String
    Public Sub New(ByVal filename As String)
        m_filename = filename
    End Sub

    ''' <summary>
    ''' Takes the first element with that name in document order, anywhere in the tree, and returns
    ''' "" for an absent attribute or an empty element name.
    ''' </summary>
    Public Function searchSingleElement(ByVal element As String, Optional ByVal attribute As String = "") As String
        ' use xmlreader data pattern (element + attribute)
        Dim ris As String = ""
        If element <> "" Then
            Dim reader As Xml.XmlReader
            reader = Xml.XmlReader.Create(m_filename)
            Try
            reader.ReadToFollowing(element)
            If attribute = "" Then ris = reader.ReadString()
            If attribute <> "" Then
                If reader.MoveToAttribute(attribute) Then
                    ris = reader.GetAttribute(attribute)
                Else
                    ris = ""
                End If
            End If
            Finally
            reader.Close()
            End Try
            reader = Nothing
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Builds one row per elementChild, and its elementMaster column holds the attribute of the
    ''' nearest preceding master, or "" when that attribute is missing. For example, &lt;g
    ''' name="A"&gt;&lt;c x="1"/&gt;&lt;c x="2"/&gt;&lt;/g&gt; gives two rows with g "A" and x "1"
    ''' and "2".
    ''' </summary>
    Public Sub fill(ByVal dt As DataTable, ByVal elementMaster As String, Optional ByVal attribute As String = "", Optional ByVal value As String = "", Optional ByVal elementChild As String = "")
        ' use xmlreader data pattern (element + attribute)
        dt.Clear()
        Dim attributeValue As String = ""
        Dim added As Boolean = False
        If elementMaster <> "" Then
            Dim i As Integer
            Dim reader As Xml.XmlReader = Xml.XmlReader.Create(m_filename)
            Try
            i = 0
            reader.ReadToFollowing(elementMaster)
            If Not dt.Columns.Contains(elementMaster) Then dt.Columns.Add(elementMaster)
            ' The Finally still closes the reader, and the table keeps its columns but has no
            ' rows.
            If elementChild = "" Then Return
            reader.ReadToFollowing(elementChild)
            While reader.MoveToNextAttribute
                If Not dt.Columns.Contains(reader.Name) Then dt.Columns.Add(reader.Name)
            End While
            ' XmlReader is forward-only, so the file is reopened to scan from the start, after the
            ' first pass took columns only from the first child.
            reader.Close()
            reader = Xml.XmlReader.Create(m_filename)
            While reader.Read
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = elementMaster Then
                    If attribute <> "" Then
                        reader.MoveToAttribute(attribute)
                        attributeValue = If(reader.GetAttribute(attribute), "")
                    End If
                End If

                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = elementChild Then
                    sottoElementi(dt, reader, attributeValue, elementMaster, elementChild)
                End If
            End While
            Finally
            reader.Close()
            End Try
            reader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds any unseen attribute as a new column, and the reader is left on the last attribute,
    ''' from which fill's next Read continues.
    ''' </summary>
    Public Sub sottoElementi(ByRef myDt As DataTable, ByVal xmlRead As Xml.XmlReader, ByVal gr As String, ByVal master As String, ByVal child As String)
        ' it works with XSL file 
        Dim dr As DataRow
        dr = myDt.NewRow
        dr(master) = gr
        While xmlRead.MoveToNextAttribute
            If Not myDt.Columns.Contains(xmlRead.Name) Then myDt.Columns.Add(xmlRead.Name)
            dr(xmlRead.Name) = xmlRead.GetAttribute(xmlRead.Name)
        End While
        myDt.Rows.Add(dr)
    End Sub

End Class
