Imports System.IO
Imports System.Xml.Serialization

Public Module Serialization
    ''' <summary>
    ''' The object's public fields as XML.
    ''' </summary>
    Public Function XmlSerialize(ByVal obj As Object) As String
        ' XmlSerializer is built for the runtime type, so a derived object writes its own fields.
        ' Passing Nothing as obj throws NullReferenceException at GetType.
        Using writer As New StringWriter()
            Dim serializer As New XmlSerializer(obj.GetType())
            serializer.Serialize(writer, obj)
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' This is the inverse of XmlSerialize for a known T. XML whose root element does not match T
    ''' makes Deserialize throw InvalidOperationException.
    ''' </summary>
    Public Function XmlParse(Of T)(ByVal xml As String) As T
        Using reader As New StringReader(xml)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(reader), T)
        End Using
    End Function
End Module
