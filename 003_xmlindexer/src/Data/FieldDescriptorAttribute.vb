' Attribute for properties that records a field name, a type and a default value. When the type is
' DateTime, the constructor ignores the default passed in and stores DateTime.MinValue. All three
' values can be changed later through the properties.
Namespace Data

<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public Class FieldDescriptorAttribute
    Inherits Attribute
    Dim FFieldName As String
    Dim FFieldType As Type
    Dim FDefaultValue As Object

    Sub New(ByVal fieldName As String, ByVal fieldType As Type, ByVal defaultValue As Object)
        FFieldName = fieldName
        FFieldType = fieldType
        ' The DateTime check compares the stored type, not the type of defaultValue, so any value
        ' passed for a DateTime field is discarded.
        If FFieldType Is GetType(DateTime) Then
            FDefaultValue = DateTime.MinValue
        Else
            FDefaultValue = defaultValue
        End If
        
    End Sub

    Public Property FieldName() As String
        Get
            Return FFieldName
        End Get
        Set(ByVal value As String)
            FFieldName = value
        End Set
    End Property

    Public Property FieldType() As Type
        Get
            Return FFieldType
        End Get
        Set(ByVal value As Type)
            FFieldType = value
        End Set
    End Property

    Public Property DefaultValue() As Object
        Get
            Return FDefaultValue
        End Get
        Set(ByVal value As Object)
            FDefaultValue = value
        End Set
    End Property
End Class
End Namespace
