' Holds named string settings, each with its own attributes, plus the root's attributes, and reads
' or writes them as XML. The file holds a comment with Info, then a "configuration" root with one
' child element per property, tagged by its name and holding its value as text. The constructor
' loads unless told not to. Load appends to the lists without clearing them. Lookups scan
' linearly, take the first match and return "" when nothing matches.
Imports System.Xml
Imports System.IO
Public Class SettingHelper


    Public PropertyList As New List(Of PropertyPair)
    ''' <summary>
    ''' The attributes of the root "configuration" element.
    ''' </summary>
    Public AttList As New List(Of PropertyPair.Att)
    ''' <summary>
    ''' -1 means no limit; otherwise Save writes only the first entries, e.g. a limit of 3 with 5
    ''' properties writes 3.
    ''' </summary>
    Public Property MaxPropertyCount As Integer = -1
    Public Property Name As String
    Public Property Info As String

    Public Sub Save()
        ' Save() builds the path from BasePath; Save(path) takes a full path, as Load does.
        Save(CommonConstant.BasePath & "\" & Name)
    End Sub
    Public Sub Save(path As String)
        Dim writeLen As Integer
        ' Create a new stream to write to the file
        Dim writer As XmlWriter

        'Start ... set up the Writer 
        Dim writerSettings As New XmlWriterSettings()
        writerSettings.NewLineChars = Environment.NewLine
        writerSettings.Indent = True
        ' Lets values with characters that XML does not allow be written without an exception.
        writerSettings.CheckCharacters = False
        '(optional) set the Wrter 
        '<?xml version="1.0" encoding="UTF-8" standalone="no" ?> 
        writer = Xml.XmlWriter.Create(path, writerSettings)
        ' Disposing closes the file, also when a write throws.
        Using writer
            ' False writes standalone="no" into the declaration.
            writer.WriteStartDocument(False)
            ' Load takes Info from the file's comment, so a load-and-save cycle keeps it as it is.
            writer.WriteComment(Info)
            '<configuration>
            writer.WriteStartElement("configuration")
            For Each att As PropertyPair.Att In AttList
                ' Attributes are written straight after the start tag, before any content, as
                ' XmlWriter requires.
                writer.WriteAttributeString(att.Name, att.Value)
            Next

            If Me.MaxPropertyCount = -1 Then
                writeLen = Me.PropertyList.Count
            Else
                writeLen = Math.Min(Me.MaxPropertyCount, Me.PropertyList.Count)
            End If
            For i As Integer = 0 To writeLen - 1
                Dim p As PropertyPair = PropertyList(i)

                '    <Property>
                writer.WriteStartElement(p.Name)

                '        <Name>Data0</Name>
                For Each att As PropertyPair.Att In p.AttList
                    writer.WriteAttributeString(att.Name, att.Value)
                Next
                '        <prop>abc</prop>
                writer.WriteString(p.Value)

                '    </Property>
                writer.WriteEndElement()
            Next

            '</configuration>
            writer.WriteEndElement()
            'End of the Document  
            writer.WriteEndDocument()
        End Using
    End Sub
    ''' <summary>
    ''' Name is used as a path if that file exists, otherwise it is looked up under BasePath. A
    ''' missing file leaves the lists untouched, and a read error is swallowed, keeping whatever was
    ''' read before it.
    ''' </summary>
    Public Sub Load(Name As String)
        Dim path As String
        If File.Exists(Name) Then
            path = Name
        Else
            path = CommonConstant.BasePath & "\" & Name
        End If

        If File.Exists(path) Then
            Try
                Using reader As XmlReader = XmlReader.Create(path)
                    'Parse the file. 
                    While (reader.Read())
                        Select Case reader.NodeType
                            Case XmlNodeType.Element
                                ' Every element other than the root becomes a property, whatever
                                ' its depth.
                                If (reader.Name <> "configuration") Then
                                    Dim p As New PropertyPair(reader.Name, "")
                                    '          <Name Index='1'>Value</Name>
                                    For i As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(i)
                                        p.AttList.Add(New PropertyPair.Att(reader.Name, reader.Value))
                                    Next

                                    '          <Name>Value</Name>
                                    p.Value = reader.ReadString()
                                    Me.PropertyList.Add(p)
                                Else
                                    For i As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(i)
                                        AttList.Add(New PropertyPair.Att(reader.Name, reader.Value))
                                    Next
                                End If
                            Case XmlNodeType.Comment
                                ' When the file has several comments, the last one read wins.
                                Me.Info = reader.Value
                        End Select
                    End While

                End Using

            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Updates the first property with this name, or appends a new one when none matches.
    ''' </summary>
    Public Sub SetProperty(Name As String, value As String)
        For Each p As PropertyPair In PropertyList
            If p.Name = Name Then
                p.Value = value
                Exit Sub
            End If
        Next
        Dim pp As New PropertyPair(Name, value)
        PropertyList.Add(pp)
    End Sub
    Public Function GetAtt(attName As String) As String
        For Each att As PropertyPair.Att In AttList
            If att.Name = attName Then Return att.Value
        Next
        Return ""
    End Function
    Public Function GetProperty(Name As String) As String
        For Each p As PropertyPair In PropertyList
            If p.Name = Name Then
                Return p.Value
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' NotLoad = True starts empty, e.g. to write a new file with Save.
    ''' </summary>
    Public Sub New(Name As String, Optional Info As String = "", Optional NotLoad As Boolean = False)
        Me.Name = Name
        Me.Info = Info
        If NotLoad = False Then
            Load(Name)
        End If
    End Sub

    Public Class PropertyPair
        Public Property Name As String
        Public Property Value As String
        Public Property AttList As New List(Of Att)

        ''' <summary>
        ''' Same rule as SetProperty: the first attribute with this name is overwritten, else one is
        ''' appended.
        ''' </summary>
        Public Sub SetAtt(attName As String, Value As String)

            For Each existing As Att In AttList

                If existing.Name = attName Then
                    existing.Value = Value
                    Exit Sub
                End If
            Next
            Dim att As New Att(attName, Value)
            AttList.Add(att)
        End Sub
        Public Function GetAtt(attName As String) As String
            For Each att As Att In AttList
                If att.Name = attName Then
                    Return att.Value
                End If
            Next
            Return ""
        End Function
        Public Sub New(Name As String, Value As String)
            Me.Name = Name
            Me.Value = Value
        End Sub


        Public Class Att
            Public Property Name As String
            Public Property Value As String
            Public Sub New(Name As String, Value As String)
                Me.Name = Name
                Me.Value = Value

            End Sub
        End Class

    End Class


End Class
