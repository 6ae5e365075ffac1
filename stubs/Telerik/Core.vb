' Stand-in for Telerik UI for WinForms, core namespace: DPI switch, light elements, shared enums and shapes.
Namespace Telerik.WinControls

  Public Enum ElementVisibility
    Visible
    Hidden
    Collapsed
  End Enum

  Public Enum BorderBoxStyle
    SingleBorder
    FourBorders
    OuterInnerBorders
  End Enum

  Public Enum RadDropDownStyle
    DropDown
    DropDownList
  End Enum

  ''' <summary>Holds the process-wide DPI switch; the stand-in controls do no DPI scaling of their own.</summary>
  Public NotInheritable Class RadControl
    Private Sub New()
    End Sub

    Public Shared Property EnableDpiScaling As Boolean = True
  End Class

  ''' <summary>Rounded-rectangle outline; only its corner radius is used when painting.</summary>
  Public Class RoundRectShape
    Public Sub New()
      Me.New(5)
    End Sub

    Public Sub New(radius As Integer)
      Me.Radius = radius
    End Sub

    Public Property Radius As Integer
  End Class

  ''' <summary>
  ''' Light visual element: stores look settings and, when one changes, tells the control at the
  ''' root of its parent chain to refresh.
  ''' </summary>
  Public Class RadElement
    Friend ParentElement As RadElement
    Friend HostControl As Control

    Private _Visibility As ElementVisibility
    Private _Alignment As ContentAlignment = ContentAlignment.MiddleLeft
    Private _Font As Font
    Private _BackColor As Color = Color.Empty
    Private _ForeColor As Color = Color.Empty

    Public Property Visibility As ElementVisibility
      Get
        Return _Visibility
      End Get
      Set(value As ElementVisibility)
        _Visibility = value
        OnChanged()
      End Set
    End Property

    Public Property Alignment As ContentAlignment
      Get
        Return _Alignment
      End Get
      Set(value As ContentAlignment)
        _Alignment = value
        OnChanged()
      End Set
    End Property

    Public Property Font As Font
      Get
        Return _Font
      End Get
      Set(value As Font)
        _Font = value
        OnChanged()
      End Set
    End Property

    Public Property BackColor As Color
      Get
        Return _BackColor
      End Get
      Set(value As Color)
        _BackColor = value
        OnChanged()
      End Set
    End Property

    Public Property ForeColor As Color
      Get
        Return _ForeColor
      End Get
      Set(value As Color)
        _ForeColor = value
        OnChanged()
      End Set
    End Property

    Friend Sub OnChanged()
      Dim Root As RadElement = Me
      Do While Root.ParentElement IsNot Nothing
        Root = Root.ParentElement
      Loop
      If TypeOf Root.HostControl Is UI.RadCommandBar Then
        DirectCast(Root.HostControl, UI.RadCommandBar).RefreshItems()
      ElseIf Root.HostControl IsNot Nothing Then
        Root.HostControl.Invalidate()
      End If
    End Sub
  End Class

  ''' <summary>Child elements of an element; adding or removing one refreshes the host control.</summary>
  Public Class RadElementList(Of T As RadElement)
    Inherits System.Collections.ObjectModel.Collection(Of T)

    Private ReadOnly Owner As RadElement

    Friend Sub New(owner As RadElement)
      Me.Owner = owner
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
      MyBase.InsertItem(index, item)
      item.ParentElement = Owner
      Owner.OnChanged()
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
      Me(index).ParentElement = Nothing
      MyBase.SetItem(index, item)
      item.ParentElement = Owner
      Owner.OnChanged()
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
      Me(index).ParentElement = Nothing
      MyBase.RemoveItem(index)
      Owner.OnChanged()
    End Sub

    Protected Overrides Sub ClearItems()
      For Each Item As T In Me
        Item.ParentElement = Nothing
      Next
      MyBase.ClearItems()
      Owner.OnChanged()
    End Sub
  End Class

End Namespace

Namespace Telerik.WinControls.Enumerations

  Public Enum SortStyle
    None
    Ascending
    Descending
  End Enum

End Namespace

' The project imports these two namespaces but uses nothing from them: one internal type each
' makes them exist.
Namespace Telerik.WinControls.UI.Data
  Friend NotInheritable Class NamespaceMarker
  End Class
End Namespace

Namespace Telerik.WinControls.Layouts
  Friend NotInheritable Class NamespaceMarker
  End Class
End Namespace
