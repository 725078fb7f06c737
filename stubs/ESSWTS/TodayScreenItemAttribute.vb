' Stand-in for the library that hosts managed Today-screen items on the device: the attribute
' that marks a UserControl as a Today item, keeping the name it is given.
<AttributeUsage(AttributeTargets.Class)> Public Class TodayScreenItemAttribute
    Inherits Attribute

    Private _name As String

    Public Sub New(ByVal name As String)
        _name = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
End Class
