''' <summary>
''' Attaches one authorization rule to a field: an operation name plus a property name and value.
''' All three are fixed by the constructor and exposed read-only. AllowMultiple is False, so a field
''' carries at most one.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)> _
Public Class AuthorizationAttribute
    Inherits Attribute

    Public Sub New(ByVal operationName As String, ByVal propertyName As String, ByVal propertyValue As Object)
        _operationName = operationName
        _propertyName = propertyName
        _propertyValue = propertyValue
    End Sub

    Private _operationName As String
    Public ReadOnly Property OperationName() As String
        Get
            Return Me._operationName
        End Get
    End Property

    Private _propertyName As String = Nothing

    Public ReadOnly Property PropertyName() As String
        Get
            Return Me._propertyName
        End Get
    End Property

    Private _propertyValue As Object = Nothing
    Public ReadOnly Property PropertyValue() As Object
        Get
            Return Me._propertyValue
        End Get
    End Property

End Class
