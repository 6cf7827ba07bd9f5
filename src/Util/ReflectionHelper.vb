Imports EnterpriseCommon.Diagnostics
Imports System.Reflection
Imports System.Globalization

Namespace Util

  ''' <summary>
  ''' Sets properties and calls methods by name through reflection on the object's runtime type.
  ''' </summary>
  Public Class ReflectionHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes a public property by name, converting the value first when it is not directly
    ''' assignable to the property type.
    ''' </summary>
    Public Shared Sub SetProperty( _
        ByVal obj As Object, _
        ByVal name As String, _
        ByVal val As Object _
        )

      Dim objType As Type = obj.GetType()
      Dim pInfo As PropertyInfo = objType.GetProperty(name)
      Diag.Assert( _
        pInfo IsNot Nothing, _
        "unable to find property {0} for type {1}", _
        name, _
        obj.GetType() _
        )

      Dim propType As Type = pInfo.PropertyType
      ' Nothing is passed through unconverted. Enum properties parse the value's string form, so
      ' "Red" and "2" both work. Other types use ChangeType with the invariant culture, so "1.5"
      ' becomes 1.5 whatever the current locale.
      If val IsNot Nothing AndAlso Not propType.IsAssignableFrom(val.GetType()) Then
        If propType.IsEnum Then
          val = [Enum].Parse(propType, val.ToString())
        Else
          val = System.Convert.ChangeType(val, propType, CultureInfo.InvariantCulture)
        End If
      End If

      pInfo.SetValue(obj, val, Nothing)
    End Sub

    Public Shared Function InvokeMethod( _
        ByVal obj As Object, _
        ByVal name As String, _
        ByVal params As Object() _
        ) As Object

      Dim objType As Type = obj.GetType()
      ' GetMethod by name alone throws AmbiguousMatchException when the method is overloaded, so
      ' the name must identify a single public method.
      Dim mInfo As MethodInfo = objType.GetMethod(name)
      Diag.Assert( _
        mInfo IsNot Nothing, _
        "unable to find method {0} for type {1}", _
        name, _
        obj.GetType() _
        )

      ' Exceptions raised inside the invoked method arrive wrapped in a TargetInvocationException.
      Return mInfo.Invoke(obj, params)
    End Function


  End Class

End Namespace
