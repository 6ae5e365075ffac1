' Stand-in for Telerik RadDropDownList: a WinForms ComboBox with the Telerik style, sort, value and element members.
Namespace Telerik.WinControls.UI

  ''' <summary>
  ''' Binding, items, FindString, Text and the SelectedIndexChanged/SelectedValueChanged events come
  ''' from ComboBox. SelectedValue also works without a ValueMember (the item itself is the value)
  ''' and matches values by their text when the types differ (e.g. "3" finds 3).
  ''' </summary>
  Public Class RadDropDownList
    Inherits ComboBox

    Private _SortStyle As Enumerations.SortStyle

    Public Sub New()
      ListElement = New RadListElement With {.HostControl = Me}
      DropDownListElement = New RadDropDownListElement(Me)
      AutoCompleteSource = AutoCompleteSource.ListItems
    End Sub

    Public ReadOnly Property ListElement As RadListElement
    Public ReadOnly Property DropDownListElement As RadDropDownListElement
    Public Property EnableMouseWheel As Boolean = True

    Public Shadows Property DropDownStyle As RadDropDownStyle
      Get
        Return If(MyBase.DropDownStyle = ComboBoxStyle.DropDownList, RadDropDownStyle.DropDownList, RadDropDownStyle.DropDown)
      End Get
      Set(value As RadDropDownStyle)
        MyBase.DropDownStyle = If(value = RadDropDownStyle.DropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
      End Set
    End Property

    ''' <summary>None keeps the insertion order; any other style sorts an unbound list.</summary>
    Public Property SortStyle As Enumerations.SortStyle
      Get
        Return _SortStyle
      End Get
      Set(value As Enumerations.SortStyle)
        _SortStyle = value
        If DataSource Is Nothing Then Sorted = value <> Enumerations.SortStyle.None
      End Set
    End Property

    ''' <summary>
    ''' An index outside the list clears the selection instead of throwing. A bound list snaps back
    ''' to its first row the first time it is cleared (the binding position cannot be -1), so -1 is
    ''' set a second time when needed.
    ''' </summary>
    Public Overrides Property SelectedIndex As Integer
      Get
        Return MyBase.SelectedIndex
      End Get
      Set(value As Integer)
        If value < 0 OrElse value >= Items.Count Then value = -1
        MyBase.SelectedIndex = value
        If value = -1 AndAlso MyBase.SelectedIndex <> -1 Then MyBase.SelectedIndex = -1
      End Set
    End Property

    ''' <summary>Nothing or an empty string clears the selection as well as the text.</summary>
    Public Overrides Property Text As String
      Get
        Return MyBase.Text
      End Get
      Set(value As String)
        If Not String.IsNullOrEmpty(value) Then
          MyBase.Text = value
          Return
        End If
        SelectedIndex = -1
        If MyBase.DropDownStyle <> ComboBoxStyle.DropDownList Then MyBase.Text = String.Empty
      End Set
    End Property

    Public Shadows Property SelectedValue As Object
      Get
        If SelectedIndex < 0 OrElse SelectedIndex >= Items.Count Then Return Nothing
        Return FilterItemOnProperty(Items(SelectedIndex), ValueMember)
      End Get
      Set(value As Object)
        SelectedIndex = IndexOfValue(value)
      End Set
    End Property

    Private Function IndexOfValue(value As Object) As Integer
      If value Is Nothing OrElse value Is DBNull.Value Then Return -1
      For I As Integer = 0 To Items.Count - 1
        Dim ItemValue As Object = FilterItemOnProperty(Items(I), ValueMember)
        If Object.Equals(ItemValue, value) Then Return I
      Next
      Dim Wanted As String = value.ToString()
      For I As Integer = 0 To Items.Count - 1
        Dim ItemValue As Object = FilterItemOnProperty(Items(I), ValueMember)
        If ItemValue IsNot Nothing AndAlso ItemValue.ToString() = Wanted Then Return I
      Next
      Return -1
    End Function

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
      If Not EnableMouseWheel Then
        Dim Handled = TryCast(e, HandledMouseEventArgs)
        If Handled IsNot Nothing Then Handled.Handled = True
        Return
      End If
      MyBase.OnMouseWheel(e)
    End Sub
  End Class

  ''' <summary>The list part; its font and keyboard-search interval are only stored.</summary>
  Public Class RadListElement
    Inherits RadElement

    Public Property KeyboardSearchResetInterval As Integer = 300
  End Class

  ''' <summary>The drop-down part: DropDownWidth is the owning combo's; the auto-complete list is only stored.</summary>
  Public Class RadDropDownListElement
    Inherits RadElement

    Private ReadOnly Owner As ComboBox
    Private _DropDownWidth As Integer
    Private _AutoCompleteSuggest As AutoCompleteSuggestHelper

    Friend Sub New(owner As ComboBox)
      Me.Owner = owner
      HostControl = owner
    End Sub

    Public Property DropDownWidth As Integer
      Get
        Return If(Owner Is Nothing, _DropDownWidth, Owner.DropDownWidth)
      End Get
      Set(value As Integer)
        _DropDownWidth = value
        If Owner IsNot Nothing AndAlso value > 0 Then Owner.DropDownWidth = value
      End Set
    End Property

    Public Property DropDownMinSize As Size

    Public ReadOnly Property AutoCompleteSuggest As AutoCompleteSuggestHelper
      Get
        If _AutoCompleteSuggest Is Nothing Then _AutoCompleteSuggest = New AutoCompleteSuggestHelper()
        Return _AutoCompleteSuggest
      End Get
    End Property
  End Class

  Public Class AutoCompleteSuggestHelper
    Public ReadOnly Property DropDownList As New RadDropDownListElement(Nothing)
  End Class

End Namespace
