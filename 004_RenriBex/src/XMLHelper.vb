' Wraps XmlReader and XmlSerializer for strings. One method pulls the text of the first element
' with a given name, and the other two turn an object into XML text and back. Each call builds its
' own reader or serializer, so calls share no state.
Imports System.IO
Imports System.Xml

Public Class XMLHelper
    Public Function GetXMLElementValue(ByVal XML As String, ByVal ElementName As String) As String
        Dim returnvalue As String
        Dim objreadersettings As System.Xml.XmlReaderSettings = New XmlReaderSettings()
        objreadersettings.DtdProcessing = DtdProcessing.Parse
        objreadersettings.XmlResolver = Nothing
        Dim xreader As XmlReader = System.Xml.XmlReader.Create(New StringReader(XML), objreadersettings)
        Dim found As Boolean
        Try
            ' Finds the first element with that name at any depth. For <a><b>1</b><b>2</b></a> and
            ' b, the result is 1. A parse error during the search yields an empty string.
            found = xreader.ReadToFollowing(ElementName)
        Catch ex As Exception
            found = False
        End Try

        If found Then
            ' This is outside the Try, so an element that holds child elements throws here instead
            ' of giving an empty string.
            returnvalue = xreader.ReadElementContentAsString()
        Else
            returnvalue = String.Empty
        End If

        Return returnvalue

    End Function

    Public Function Deserialize(Of T As Class)(input As String) As T
        Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(T))

        Using sr As New StringReader(input)
            Return CType(ser.Deserialize(sr), T)
        End Using
    End Function

    Public Function Serialize(Of T)(ObjectToSerialize As T) As String
        ' The serializer is built from the runtime type, so a derived instance is written with its
        ' own members, and a Nothing argument fails at this line.
        Dim ser As New System.Xml.Serialization.XmlSerializer(ObjectToSerialize.GetType)

        Using sw As New StringWriter()
            ser.Serialize(sw, ObjectToSerialize)
            Return sw.ToString
        End Using
    End Function
End Class
