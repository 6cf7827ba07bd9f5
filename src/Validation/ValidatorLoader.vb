' Builds the validator for an object from its metadata. StandardValidator is used alone when no
' validators are configured or none load. Otherwise the result is a CompositeValidator holding
' StandardValidator followed by the loaded ones.
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Discovery
Namespace Validation

    Public Class ValidatorLoader
        ''' <summary>
        ''' The private constructor leaves the shared Load as the only way to use the class.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Load(ByVal objectInfo As ObjectInfo) As IValidator
            If (objectInfo.Validators Is Nothing) Then
                Return New StandardValidator()
            End If
            Dim validators() As IValidator
            Dim loader As New ObjectLoader(Of IValidator)("validator")

            validators = loader.LoadObjects(objectInfo.Validators)
            If (validators.Length = 0) Then
                Return New StandardValidator()
            End If
            Dim list As New List(Of IValidator)
            ' StandardValidator goes first in the array, ahead of the configured validators.
            list.Add(New StandardValidator())
            list.AddRange(validators)

            Dim compVal As CompositeValidator = New CompositeValidator()
            compVal.Validators = list.ToArray()
            Return compVal
        End Function
    End Class
End Namespace
