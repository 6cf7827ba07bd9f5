Imports System.Xml
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.ErrorHandling
Imports EnterpriseCommon.Security

Public Class ServerExceptionTests

    <Fact>
    Public Sub ServerExceptionsWriteThemselvesUnderTheirMarkedName()
        Dim doc As New XmlDocument()
        Dim expected As New Dictionary(Of IServerException, String) From {
            {New GeneralServerException("general"), "<GeneralServerException DetailMessage=""general"" />"},
            {New StoredProcedureException("failed"), "<StoredProcedureException DetailMessage=""failed"" />"},
            {New DuplicateKeyException(), "<DuplicateKeyException DetailMessage=""Duplicate primary key value encountered"" />"},
            {New AccessDeniedException("Orders", AccessType.InsertData), "<AccessDeniedException TargetName=""Orders"" AccessType=""InsertData"" />"}}

        For Each pair As KeyValuePair(Of IServerException, String) In expected
            Dim element As XmlElement = pair.Key.ToXml(doc)
            Assert.Equal(pair.Value, element.OuterXml)
            Dim marks() As Object = pair.Key.GetType().GetCustomAttributes(GetType(ServerExceptionAttribute), False)
            Assert.Equal(element.Name, CType(marks(0), ServerExceptionAttribute).Name)
        Next

        Dim noDetail As New GeneralServerException()
        noDetail.DetailMessage = Nothing
        Assert.Equal("<GeneralServerException />", noDetail.ToXml(doc).OuterXml)
    End Sub

End Class
