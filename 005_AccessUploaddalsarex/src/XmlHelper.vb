''' <summary>
''' XML text to and from the message classes; the root carries no namespace declarations.
''' </summary>
Public Class XmlHelper
    Public Shared Function XmlSerialize(ByVal obj As Object, ByVal encoding As Encoding) As String
        Dim ns As New XmlSerializerNamespaces()
        ns.Add(String.Empty, String.Empty)
        Using ms As New MemoryStream()
            Using w As New StreamWriter(ms, encoding)
                Dim xs As New XmlSerializer(obj.GetType())
                xs.Serialize(w, obj, ns)
            End Using
            Return encoding.GetString(ms.ToArray()).TrimStart(ChrW(&HFEFF))
        End Using
    End Function

    ''' <summary>
    ''' A Nothing reply gives Nothing.
    ''' </summary>
    Public Shared Function XmlDeserialize(Of T)(ByVal xml As String, Optional ByVal encoding As Encoding = Nothing) As T
        If xml Is Nothing Then Return Nothing
        Using sr As New StringReader(xml)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(sr), T)
        End Using
    End Function
End Class
