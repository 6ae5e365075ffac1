''' <summary>
''' Contiene le definizioni dei font standard
''' </summary>
''' <remarks></remarks>
Public Class tFont
    ''' <summary>
    ''' Each font is built once per instance. Fonts sized from a factor scale their point size; the
    ''' others keep a fixed size.
    ''' </summary>
    Public ReadOnly Form As Drawing.Font
    Public ReadOnly Menu As Drawing.Font
    Public ReadOnly Label As Drawing.Font
    Public ReadOnly TextBox As Drawing.Font
    Public ReadOnly PdfViewer As Drawing.Font
    Public ReadOnly MonthCalendar As Drawing.Font
    Public ReadOnly ComboBox As Drawing.Font
    Public ReadOnly CheckBox As Drawing.Font
    Public ReadOnly Button As Drawing.Font
    Public ReadOnly TreeView As Drawing.Font
    Public ReadOnly GridHeading As Drawing.Font
    Public ReadOnly GridRow As Drawing.Font
    Public ReadOnly Panel As Drawing.Font
    Public ReadOnly RadioButton As Drawing.Font

    ''' <summary>
    ''' The global scale factors are read only here, so a tFont created before the factors change
    ''' keeps the old sizes.
    ''' </summary>
    Public Sub New()
        ' Only the form font is bold and follows the width factor, e.g. factor 1.5 gives 15 point
        ' Verdana.
        Me.Form = New Drawing.Font("Verdana", CSng(10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo), FontStyle.Bold, GraphicsUnit.Point)
        ' Menu, text, list and grid fonts follow the height factor, converted with CSng, e.g. 8 ×
        ' 1.25 gives a 10 point menu font.
        Me.Menu = New Drawing.Font("Trebuchet MS", CSng(8 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        ' The label font stays at 11 points at any screen scale.
        Me.Label = New Drawing.Font("Trebuchet MS", 11, FontStyle.Regular, GraphicsUnit.Point)
        Me.TextBox = New Drawing.Font("Trebuchet MS", CSng(10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.PdfViewer = New Drawing.Font("Trebuchet MS", CSng(10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.MonthCalendar = New Drawing.Font("Trebuchet MS", CSng(9 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.ComboBox = New Drawing.Font("Trebuchet MS", CSng(10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.CheckBox = New Drawing.Font("Trebuchet MS", CSng(11 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        ' The button font stays at 10 points regardless of scale.
        Me.Button = New Drawing.Font("Trebuchet MS", 10, FontStyle.Regular, GraphicsUnit.Point)
        Me.TreeView = New Drawing.Font("Trebuchet MS", CSng(9 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        ' Grid heading and grid row fonts are the same 9 point Verdana, scaled by the height
        ' factor.
        Me.GridHeading = New Drawing.Font("Verdana", CSng(9 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.GridRow = New Drawing.Font("Verdana", CSng(9 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.Panel = New Drawing.Font("Trebuchet MS", CSng(9 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
        Me.RadioButton = New Drawing.Font("Trebuchet MS", CSng(9 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), FontStyle.Regular, GraphicsUnit.Point)
    End Sub
End Class
