' A course button exposes the name and enabled state of its assigned course, plus a bindable
' Shrinked flag stored as a dependency property.
Imports System.Windows

Public Class CourseButton
    Public Course As RoomCourse
    Public Shared ReadOnly ShrinkedProperty As DependencyProperty = _
        DependencyProperty.Register("Shrinked", GetType(Boolean), GetType(CourseButton))
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Course must be assigned before these properties are read, or reading Course.Name fails with
    ''' a null reference.
    ''' </summary>
    Public ReadOnly Property CourseName As String
        Get
            Return Course.Name
        End Get
    End Property
    Public ReadOnly Property Enabled As Boolean
        Get
            Return Course.IsEnabled
        End Get
    End Property
    Public Property Shrinked As Boolean
        Get
            Return CBool(GetValue(ShrinkedProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShrinkedProperty, value)
        End Set
    End Property
End Class
