' Stand-in for Telerik.WinControls.Data sort and filter descriptors: plain holders that the grid stand-ins apply to DataViews.
Namespace Telerik.WinControls.Data

    ''' <summary>
    ''' Only four operators exist here, unlike Telerik's FilterOperator, which also has comparisons,
    ''' EndsWith, NotContains, IsNull and others; every operator not handled below gives an empty
    ''' filter.
    ''' </summary>
    Public Enum FilterOperator
        None
        IsEqualTo
        Contains
        StartsWith
    End Enum

    Public Class SortDescriptor
        Public Property PropertyName As String = String.Empty
        Public Property Direction As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String, direction As System.ComponentModel.ListSortDirection)
            Me.PropertyName = propertyName
            Me.Direction = direction
        End Sub

        ''' <summary>DataView sort text for this descriptor, e.g. "[C5] DESC".</summary>
        Friend Function ToSortText() As String
            Return "[" & PropertyName & "]" & If(Direction = System.ComponentModel.ListSortDirection.Descending, " DESC", "")
        End Function
    End Class

    Public Class FilterDescriptor
        Public Property PropertyName As String = String.Empty
        Public Property [Operator] As FilterOperator = FilterOperator.None
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String, op As FilterOperator, value As Object)
            Me.PropertyName = propertyName
            Me.Operator = op
            Me.Value = value
        End Sub

        ''' <summary>DataView row filter for this descriptor, or "" when it has no value to test.</summary>
        Friend Function ToFilterText() As String
            If Value Is Nothing OrElse Value Is DBNull.Value OrElse Value.ToString.Length = 0 Then Return String.Empty
            Dim text As String = Value.ToString.Replace("'", "''")
            Dim pattern As String = text.Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
            Select Case [Operator]
                Case FilterOperator.Contains
                    Return "[" & PropertyName & "] LIKE '%" & pattern & "%'"
                Case FilterOperator.StartsWith
                    Return "[" & PropertyName & "] LIKE '" & pattern & "%'"
                Case FilterOperator.IsEqualTo
                    Return "[" & PropertyName & "] = '" & text & "'"
                Case Else
                    Return String.Empty
            End Select
        End Function
    End Class

    ''' <summary>
    ''' A descriptor list that tells its grid when it changes.
    ''' </summary>
    Public Class DescriptorCollection(Of T)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Friend Event Changed As EventHandler

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As T)
            MyBase.SetItem(index, item)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class SortDescriptorCollection
        Inherits DescriptorCollection(Of SortDescriptor)
    End Class

    Public Class FilterDescriptorCollection
        Inherits DescriptorCollection(Of FilterDescriptor)
    End Class

End Namespace
