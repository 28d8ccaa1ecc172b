' Stand-in for the host (Grasshopper): the archive that saves and opens definitions. A .gh file
' here is what Serialize_Binary gives: the chunk tree as XML text.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace GH_IO.Serialization

    Public Interface GH_ISerializable
        Function Write(writer As GH_IWriter) As Boolean
        Function Read(reader As GH_IReader) As Boolean
    End Interface

    ''' <summary>
    ''' Far fewer members than the GH_IO writer, which also has SetDouble and many other typed
    ''' setters.
    ''' </summary>
    Public Interface GH_IWriter
        Sub SetString(name As String, value As String)
        Sub SetBoolean(name As String, value As Boolean)
        Sub SetInt32(name As String, value As Integer)
        Sub SetInt64(name As String, value As Long)
        Sub SetByte(name As String, value As Byte)
        Sub SetByteArray(name As String, value As Byte())
        Sub SetGuid(name As String, value As Guid)
        Function CreateChunk(name As String, index As Integer) As GH_IWriter
    End Interface

    ''' <summary>
    ''' Far fewer members than the GH_IO reader, which also has GetDouble and ItemExists; here a
    ''' missing item shows only as the KeyNotFoundException from GetItem.
    ''' </summary>
    Public Interface GH_IReader
        Function GetString(name As String) As String
        Function GetBoolean(name As String) As Boolean
        Function GetInt32(name As String) As Integer
        Function GetInt64(name As String) As Long
        Function GetByte(name As String) As Byte
        Function GetByteArray(name As String) As Byte()
        Function GetGuid(name As String) As Guid
        Function FindChunk(name As String, index As Integer) As GH_IReader
    End Interface

    ''' <summary>A named chunk of items, with nested chunks.</summary>
    Friend Class GH_Chunk
        Implements GH_IWriter, GH_IReader

        Private ReadOnly m_element As XElement

        Friend Sub New(element As XElement)
            m_element = element
        End Sub

        Private Sub SetItem(name As String, value As String)
            m_element.Elements("item").Where(Function(e) e.Attribute("name").Value = name).Remove()
            m_element.Add(New XElement("item", New XAttribute("name", name), value))
        End Sub

        Private Function GetItem(name As String) As String
            Dim item = m_element.Elements("item").FirstOrDefault(Function(e) e.Attribute("name").Value = name)
            If item Is Nothing Then Throw New KeyNotFoundException("The archive holds no item " & name & ".")
            Return item.Value
        End Function

        Public Sub SetString(name As String, value As String) Implements GH_IWriter.SetString
            SetItem(name, If(value, ""))
        End Sub
        Public Sub SetBoolean(name As String, value As Boolean) Implements GH_IWriter.SetBoolean
            SetItem(name, XmlConvert.ToString(value))
        End Sub
        Public Sub SetInt32(name As String, value As Integer) Implements GH_IWriter.SetInt32
            SetItem(name, XmlConvert.ToString(value))
        End Sub
        Public Sub SetInt64(name As String, value As Long) Implements GH_IWriter.SetInt64
            SetItem(name, XmlConvert.ToString(value))
        End Sub
        Public Sub SetByte(name As String, value As Byte) Implements GH_IWriter.SetByte
            SetItem(name, XmlConvert.ToString(value))
        End Sub
        Public Sub SetByteArray(name As String, value As Byte()) Implements GH_IWriter.SetByteArray
            SetItem(name, Convert.ToBase64String(value))
        End Sub
        Public Sub SetGuid(name As String, value As Guid) Implements GH_IWriter.SetGuid
            SetItem(name, value.ToString())
        End Sub

        Public Function GetString(name As String) As String Implements GH_IReader.GetString
            Return GetItem(name)
        End Function
        Public Function GetBoolean(name As String) As Boolean Implements GH_IReader.GetBoolean
            Return XmlConvert.ToBoolean(GetItem(name))
        End Function
        Public Function GetInt32(name As String) As Integer Implements GH_IReader.GetInt32
            Return XmlConvert.ToInt32(GetItem(name))
        End Function
        Public Function GetInt64(name As String) As Long Implements GH_IReader.GetInt64
            Return XmlConvert.ToInt64(GetItem(name))
        End Function
        Public Function GetByte(name As String) As Byte Implements GH_IReader.GetByte
            Return XmlConvert.ToByte(GetItem(name))
        End Function
        Public Function GetByteArray(name As String) As Byte() Implements GH_IReader.GetByteArray
            Return Convert.FromBase64String(GetItem(name))
        End Function
        Public Function GetGuid(name As String) As Guid Implements GH_IReader.GetGuid
            Return New Guid(GetItem(name))
        End Function

        Public Function CreateChunk(name As String, index As Integer) As GH_IWriter Implements GH_IWriter.CreateChunk
            Dim element As New XElement("chunk", New XAttribute("name", name), New XAttribute("index", index))
            m_element.Add(element)
            Return New GH_Chunk(element)
        End Function

        Public Function FindChunk(name As String, index As Integer) As GH_IReader Implements GH_IReader.FindChunk
            Dim element = m_element.Elements("chunk").FirstOrDefault(
                Function(e) e.Attribute("name").Value = name AndAlso CInt(e.Attribute("index")) = index)
            Return If(element Is Nothing, Nothing, New GH_Chunk(element))
        End Function
    End Class

    Public Class GH_Archive
        Private m_root As New XElement("archive")

        Public Function AppendObject(obj As GH_ISerializable, name As String) As Boolean
            Return obj.Write(New GH_Chunk(m_root).CreateChunk(name, 0))
        End Function

        Public Function ExtractObject(obj As GH_ISerializable, name As String) As Boolean
            Dim chunk = New GH_Chunk(m_root).FindChunk(name, 0)
            Return chunk IsNot Nothing AndAlso obj.Read(chunk)
        End Function

        ''' <summary>
        ''' Gives the chunk tree as UTF-8 XML text, so ReadFromFile reads only files written this
        ''' way; Grasshopper's binary archive is not XML.
        ''' </summary>
        Public Function Serialize_Binary() As Byte()
            Return Encoding.UTF8.GetBytes(m_root.ToString())
        End Function

        Public Function Deserialize_Binary(bytes As Byte()) As Boolean
            m_root = XElement.Parse(Encoding.UTF8.GetString(bytes))
            Return True
        End Function

        Public Function ReadFromFile(path As String) As Boolean
            Return Deserialize_Binary(File.ReadAllBytes(path))
        End Function
    End Class

End Namespace
