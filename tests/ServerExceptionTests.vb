Imports System.Xml
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.ErrorHandling
Imports EnterpriseCommon.Security

Public Class ServerExceptionTests

    <Fact>
    Public Sub ServerExceptionsWriteThemselvesUnderTheirMarkedName()
        Dim doc As New XmlDocument()
        ' Each exception is paired with the exact XML it must write. AccessDeniedException writes
        ' its target and access type instead of a detail message.
        Dim expected As New Dictionary(Of IServerException, String) From {
            {New GeneralServerException("general"), "<GeneralServerException DetailMessage=""general"" />"},
            {New StoredProcedureException("failed"), "<StoredProcedureException DetailMessage=""failed"" />"},
            {New DuplicateKeyException(), "<DuplicateKeyException DetailMessage=""Duplicate primary key value encountered"" />"},
            {New AccessDeniedException("Orders", AccessType.InsertData, True), "<AccessDeniedException TargetName=""Orders"" AccessType=""InsertData"" />"}}

        ' BinaryFormatter accepts only types marked serialisable, so each exception type must
        ' carry that mark.
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        For Each pair As KeyValuePair(Of IServerException, String) In expected
            Dim element As XmlElement = pair.Key.ToXml(doc)
            Assert.Equal(pair.Value, element.OuterXml)
            ' As across a remoting channel: the copy keeps what the exception carries.
            Dim stream As New MemoryStream()
            formatter.Serialize(stream, pair.Key)
            stream.Position = 0
            Dim copy As Exception = CType(formatter.Deserialize(stream), Exception)
            Assert.Equal(pair.Value, CType(copy, IServerException).ToXml(doc).OuterXml)
            ' The message must also survive the round trip, not only the fields written to XML.
            Assert.Equal(CType(pair.Key, Exception).Message, copy.Message)
            Dim marks() As Object = pair.Key.GetType().GetCustomAttributes(GetType(ServerExceptionAttribute), False)
            ' The element name must equal the name on the type's own ServerExceptionAttribute,
            ' looked up without inherited attributes.
            Assert.Equal(element.Name, CType(marks(0), ServerExceptionAttribute).Name)
        Next

        Dim noDetail As New GeneralServerException()
        noDetail.DetailMessage = Nothing
        ' With DetailMessage set to Nothing, the attribute is left out entirely rather than
        ' written empty.
        Assert.Equal("<GeneralServerException />", noDetail.ToXml(doc).OuterXml)
    End Sub

End Class
