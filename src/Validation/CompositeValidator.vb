Imports EnterpriseCommon.Diagnostics

Namespace Validation
  ''' <summary>
  ''' Runs each child validator in array order against the same row; the first exception thrown
  ''' stops the rest.
  ''' </summary>
  Public Class CompositeValidator : Implements IValidator

    Public Sub New()
      ' Starting with an empty array means Validate does nothing until Validators is assigned.
      m_Validators = New IValidator() {}
    End Sub

    Private m_Validators As IValidator()
    Public Property Validators() As IValidator()
      Get
        Return m_Validators
      End Get
      Set(ByVal Value As IValidator())
        m_Validators = Value
      End Set
    End Property

    Public Sub Validate(ByVal row As DataRow) Implements IValidator.Validate
      For Each validator As IValidator In m_Validators
        validator.Validate(row)
      Next
    End Sub


  End Class
End Namespace
