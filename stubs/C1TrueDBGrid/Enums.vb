' Stand-in for the ComponentOne C1TrueDBGrid enumerations and event argument types (only the members the parts use).
Namespace C1.Win.C1TrueDBGrid

    Public Enum AlignHorzEnum
        General
        Near
        Center
        Far
    End Enum

    Public Enum AlignVertEnum
        Top
        Center
        Bottom
    End Enum

    Public Enum ScrollBarStyleEnum
        None
        Automatic
        Standard
    End Enum

    Public Enum PresentationEnum
        Normal
        ComboBox
    End Enum

    Public Enum DataViewEnum
        Normal
        GroupBy
    End Enum

    Public Enum MarqueeEnum
        FloatingEditor
        HighlightCell
        HighlightRow
    End Enum

    Public Enum AddNewModeEnum
        NoAddNew
        AddNewCurrent
    End Enum

    Public Enum TabActionEnum
        ControlNavigation
        ColumnNavigation
        GridNavigation
    End Enum

    Public Enum FlatModeEnum
        Standard
        Flat
        Popup
    End Enum

    ''' <summary>Column event data: the index and the column concerned.</summary>
    Public Class ColEventArgs
        Inherits EventArgs
        Public ReadOnly Property ColIndex As Integer
        Public ReadOnly Property Column As C1DataColumn
        Public Sub New(colIndex As Integer, column As C1DataColumn)
            Me.ColIndex = colIndex
            Me.Column = column
        End Sub
    End Class

    ''' <summary>Raised before an edited cell value is written; Cancel puts the old value back.</summary>
    Public Class BeforeColUpdateEventArgs
        Inherits ColEventArgs
        Public ReadOnly Property OldValue As Object
        Public Property Cancel As Boolean
        Public Sub New(colIndex As Integer, column As C1DataColumn, oldValue As Object)
            MyBase.New(colIndex, column)
            Me.OldValue = oldValue
        End Sub
    End Class

End Namespace
