' Provides static XML helpers around lot files. They read a file into a string, serialize and
' deserialize typed objects with XmlSerializer, and archive processed files. Deserialization is
' strict, so unknown elements abort it instead of being skipped.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports belnetor.OfficeLine.Integration

Public Class XMLHelper

    ''' <summary>
    ''' Reads the whole file; StreamReader honours a byte order mark and otherwise reads UTF-8.
    ''' </summary>
    Public Shared Function GetStringFileContent(filename As String) As String
        Using stream_reader As New System.IO.StreamReader(filename)
            Return stream_reader.ReadToEnd()
        End Using
    End Function


    ''' <summary>
    ''' Returns Nothing for a null object. Without an encoding, UTF-16 little endian without a byte
    ''' order mark is set, and the output has an XML declaration and no indentation.
    ''' </summary>
    Public Shared Function SerializeObject(Of T)(toSerialize As T, Optional encoding As Encoding = Nothing) As String

        If toSerialize Is Nothing Then Return Nothing

        If encoding Is Nothing Then
            encoding = New UnicodeEncoding(False, False)
        End If

        Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(T))

        Dim settings As New System.Xml.XmlWriterSettings With {
                .Encoding = encoding,
                .Indent = False,
                .OmitXmlDeclaration = False
            }

        Using textWriter As New IO.StringWriter
            Using xmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(textWriter, settings)
                xmlSerializer.Serialize(xmlWriter, toSerialize)
            End Using
            Return textWriter.ToString
        End Using

    End Function

    ''' <summary>
    ''' An empty or null string gives the default of T, which is Nothing for reference types.
    ''' </summary>
    Public Shared Function DeserializeObject(Of T)(xmlString As String) As T
        Try
            If String.IsNullOrEmpty(xmlString) Then
                Return Nothing
            End If

            Dim serializer As New XmlSerializer(GetType(T))
            Dim settings As New XmlReaderSettings()

            AddHandler serializer.UnknownElement, AddressOf Serializer_UnknownElement

            ' No settings need modifying here
            Using textReader As New StringReader(xmlString)
                Using xmlReader As XmlReader = XmlReader.Create(textReader, settings)

                    Return CType(serializer.Deserialize(xmlReader), T)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Moves the file into an "Archiv" folder beside it, overwriting an existing copy. For example,
    ''' in\a.xml with ok True becomes in\Archiv\a_OK.xml, and with False it becomes a_Failed.xml.
    ''' Errors are logged and then rethrown.
    ''' </summary>
    Public Shared Sub BackUp(importPath As String, file As String, ok As Boolean)
        Try
            Dim szDir As String = Path.Combine(Path.GetDirectoryName(file), "Archiv")
            Dim szFileName As String
            If ok Then
                szFileName = String.Format("{0}_{1}.xml", Path.GetFileNameWithoutExtension(file), "OK")
            Else
                szFileName = String.Format("{0}_{1}.xml", Path.GetFileNameWithoutExtension(file), "Failed")
            End If
            szFileName = Path.Combine(szDir, szFileName)
            If Not Directory.Exists(szDir) Then
                Directory.CreateDirectory(szDir)
            End If
            Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(file, szFileName, True)
        Catch ex As Exception
            BasicFunctions.LogError(ex, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fires for any element the target type does not map, making deserialization fail with the
    ''' element name and its position.
    ''' </summary>
    Private Shared Sub Serializer_UnknownElement(sender As Object, e As XmlElementEventArgs)
        Throw New InvalidOperationException(
            String.Format("Unknown Element {0}, Line Number {1} Line Position {2}", e.Element.Name, e.LineNumber,
                          e.LinePosition))
    End Sub

End Class
