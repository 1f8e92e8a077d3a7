' Spreads added elements across WrapPanel pages stacked in the root grid, with only the current
' page visible. AddElement fills the last page up to ItemsPerPage and then starts a new collapsed
' page, and only the first page starts visible. CurrentPage switches which page is visible.
' ItemsPerPage is read only when an element is added, so pages that are already full keep their
' size.
Imports System.Windows
Imports System.Windows.Controls

Public Class PagedWrapPanel

    Private _Pages As New List(Of WrapPanel)
    Private _LastPage As WrapPanel
    Private _ItemsPerPage As Integer
    Private _CurrentPage As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property ItemsPerPage As Integer
        Get
            Return _ItemsPerPage
        End Get
        Set(value As Integer)
            _ItemsPerPage = value
        End Set
    End Property

    Public ReadOnly Property PageCount As Integer
        Get
            Return _Pages.Count
        End Get
    End Property

    Public Property CurrentPage As Integer
        Get
            Return _CurrentPage
        End Get
        Set(value As Integer)
            ' With no pages yet, every value is out of range and throws.
            If value < 0 OrElse value >= PageCount Then Throw New ArgumentOutOfRangeException
            If _CurrentPage <> value Then
                ' Hiding the old page before showing the new one keeps exactly one page visible.
                _Pages(_CurrentPage).Visibility = Visibility.Collapsed
                _CurrentPage = value
                _Pages(_CurrentPage).Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub AddElement(element As UIElement)
        ' With ItemsPerPage 4, the fifth element starts page two. With ItemsPerPage 0 or less,
        ' every element gets its own page.
        If _LastPage Is Nothing OrElse _LastPage.Children.Count >= ItemsPerPage Then
            _LastPage = New WrapPanel
            If _Pages.Count = 0 Then
                _LastPage.Visibility = Visibility.Visible
            Else
                _LastPage.Visibility = Visibility.Collapsed
            End If
            _Pages.Add(_LastPage)
            _RootGrid.Children.Add(_LastPage)
        End If

        _LastPage.Children.Add(element)
    End Sub
End Class
