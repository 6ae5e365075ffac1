' Stand-in for Telerik RadOpenFileDialog: wraps the WinForms OpenFileDialog; OpenFileDialogForm.Text is the dialog title.
Namespace Telerik.WinControls.UI

    Public Class RadOpenFileDialog
        Implements IDisposable

        Private ReadOnly _dialog As New OpenFileDialog
        Private ReadOnly _form As New RadOpenFileDialogForm

        Public ReadOnly Property OpenFileDialogForm As RadOpenFileDialogForm
            Get
                Return _form
            End Get
        End Property

        Public Property MultiSelect As Boolean
            Get
                Return _dialog.Multiselect
            End Get
            Set(value As Boolean)
                _dialog.Multiselect = value
            End Set
        End Property

        Public Property InitialDirectory As String
            Get
                Return _dialog.InitialDirectory
            End Get
            Set(value As String)
                _dialog.InitialDirectory = value
            End Set
        End Property

        Public Property FileName As String
            Get
                Return _dialog.FileName
            End Get
            Set(value As String)
                _dialog.FileName = value
            End Set
        End Property

        Public ReadOnly Property FileNames As String()
            Get
                Return _dialog.FileNames
            End Get
        End Property

        Public Function ShowDialog() As DialogResult
            ' Only the title reaches the system dialog, copied at each ShowDialog; in Telerik,
            ' OpenFileDialogForm is the dialog's own themed window.
            _dialog.Title = If(_form.Text, String.Empty)
            Return _dialog.ShowDialog()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _dialog.Dispose()
        End Sub
    End Class

    ''' <summary>Only the title of the dialog window.</summary>
    Public Class RadOpenFileDialogForm
        Public Property Text As String = String.Empty
    End Class

End Namespace
