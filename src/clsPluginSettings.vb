Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' What the settings of both plug-ins share. The host stores them as the XML that SerializeToXML
''' writes and DeserializeFromXML reads back.
''' </summary>
Public MustInherit Class clsPluginSettings(Of T As clsPluginSettings(Of T))
    Public Property SortOrder As Byte = 0
    Public Property Enabled As Boolean = True
    Public Property CashbackAvailable As Boolean = False

    Public Shared Function DeserializeFromXML(strXml As String) As T
        Using oReader As New StringReader(strXml)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(oReader), T)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using oWriter As New StringWriter
            Call New XmlSerializer(GetType(T)).Serialize(oWriter, Me)
            Return oWriter.ToString
        End Using
    End Function
End Class
