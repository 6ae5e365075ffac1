' Prepares a user control the first time it loads. It walks the child controls to a fixed depth,
' calls SetBackground on each one it visits, and registers text boxes and combo boxes with a
' per-instance highlighter. Layout is suspended in the constructor and resumed only at Load. A
' control found focused during the walk is focused again at the end.
Imports System.Windows.Forms
Imports System.Drawing
Imports Configurazioni.MyObjDefinition
''' <summary>
''' Classe che identifica una UserControl
''' </summary>
Public Class MyUserControl
	Inherits UserControl

	''' <summary>
	''' Bound to this control in the constructor; every highlighted child is registered with it
	''' during Load.
	''' </summary>
	Private ReadOnly FormHighlighter As New MyHighlighter
	''' <summary>
	''' Set after the first Load pass so that the walk never runs twice if Load is raised again.
	''' </summary>
	Private IsActivated As Boolean

	Public Sub New()
		' Paired with the ResumeLayout at the start of Load, so layout stays suspended from
		' construction until the control loads.
		Me.SuspendLayout()

		' No automatic scaling, so sizes and the font below are used exactly as set.
		Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None
		Me.Font = New System.Drawing.Font("Calibri", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.BackColor = MyObjDefinition.DefaultBackColor

		FormHighlighter.ContainerControl = Me
	End Sub

	Private Sub MyUserControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Me.ResumeLayout()

		'Carico gli sfondi sul modulo corrente
		If Not IsActivated Then
			SetBackground(Me)

			Dim objCtrlFocused As Windows.Forms.Control = Nothing

			'Carico gli sfondi sui controlli di secondo livello
			For Each objCtrl As Control In Me.Controls
				SetBackground(objCtrl)

				If TypeOf (objCtrl) Is MyTabControl Then
					For Each objTabPage As Control In CType(objCtrl, MyTabControl).Controls
						For Each objControl As Control In objTabPage.Controls
							SetBackground(objControl)

							If TypeOf (objControl) Is MyPanel Then
								For Each objCtrlIn As Control In CType(objControl, MyPanel).Controls
									SetBackground(objCtrlIn)

									If TypeOf (objCtrlIn) Is MyPanel Then
										For Each objCtrlInIn As Control In CType(objCtrlIn, MyPanel).Controls
											SetBackground(objCtrlInIn)

											If TypeOf (objCtrlInIn) Is MyTextBox OrElse TypeOf (objCtrlInIn) Is MyComboBox OrElse TypeOf (objCtrlInIn) Is MyComboBoxPartialSearch Then
												FormHighlighter.SetHighlightOnFocus(objCtrlInIn, True)
												If objCtrlInIn.Focused Then
													objCtrlFocused = objCtrlInIn
												End If
											End If
										Next
									Else
										If TypeOf (objCtrlIn) Is MyTextBox OrElse TypeOf (objCtrlIn) Is MyComboBox OrElse TypeOf (objCtrlIn) Is MyComboBoxPartialSearch Then
											FormHighlighter.SetHighlightOnFocus(objCtrlIn, True)
											If objCtrlIn.Focused Then
												objCtrlFocused = objCtrlIn
											End If
										End If
									End If
								Next
							Else
								If TypeOf (objControl) Is MyTextBox OrElse TypeOf (objControl) Is MyComboBox OrElse TypeOf (objControl) Is MyComboBoxPartialSearch Then
									FormHighlighter.SetHighlightOnFocus(objControl, True)
									If objControl.Focused Then
										objCtrlFocused = objControl
									End If
								End If
							End If
						Next
					Next
				Else

					Dim objCtrlChecked As Control = objCtrl
					If TypeOf objCtrlChecked Is MyPanel OrElse TypeOf objCtrlChecked Is MyPanelScrollable Then
						If TypeOf objCtrlChecked Is MyPanelScrollable Then
							' A scrollable panel's children are read from its first control as the
							' inner container; if that slot is empty or of another type, this line
							' throws.
							objCtrlChecked = CType(CType(objCtrlChecked, MyPanelScrollable).Controls.Item(0), Telerik.WinControls.UI.RadScrollablePanelContainer)
						End If

						For Each objControl As Control In objCtrlChecked.Controls
							SetBackground(objControl)

							If TypeOf (objControl) Is MyPanel Then
								For Each objCtrlIn As Control In CType(objControl, MyPanel).Controls
									SetBackground(objCtrlIn)

									If TypeOf (objCtrlIn) Is MyPanel Then
										For Each objCtrlInIn As Control In CType(objCtrlIn, MyPanel).Controls
											SetBackground(objCtrlInIn)

											If TypeOf (objCtrlInIn) Is MyTextBox OrElse TypeOf (objCtrlInIn) Is MyComboBox OrElse TypeOf (objCtrlInIn) Is MyComboBoxPartialSearch Then
												FormHighlighter.SetHighlightOnFocus(objCtrlInIn, True)
												If objCtrlInIn.Focused Then
													objCtrlFocused = objCtrlInIn
												End If
											End If
										Next
									Else
										If TypeOf (objCtrlIn) Is MyTextBox OrElse TypeOf (objCtrlIn) Is MyComboBox OrElse TypeOf (objCtrlIn) Is MyComboBoxPartialSearch Then
											FormHighlighter.SetHighlightOnFocus(objCtrlIn, True)
											If objCtrlIn.Focused Then
												objCtrlFocused = objCtrlIn
											End If
										End If
									End If
								Next
							Else
								If TypeOf (objControl) Is MyTextBox OrElse TypeOf (objControl) Is MyComboBox OrElse TypeOf (objControl) Is MyComboBoxPartialSearch Then
									FormHighlighter.SetHighlightOnFocus(objControl, True)
									If objControl.Focused Then
										objCtrlFocused = objControl
									End If
								End If
							End If
						Next
					End If

					' Top-level controls outside a tab control are registered here themselves,
					' after any panel contents.
					If TypeOf (objCtrl) Is MyTextBox OrElse TypeOf (objCtrl) Is MyComboBox OrElse TypeOf (objCtrl) Is MyComboBoxPartialSearch Then
						FormHighlighter.SetHighlightOnFocus(objCtrl, True)
						If objCtrl.Focused Then
							objCtrlFocused = objCtrl
						End If
					End If
				End If

			Next

			' Only the last focused control in walk order is kept. Focusing its parent first and
			' then the control moves focus away and back after highlighting has been registered.
			If objCtrlFocused IsNot Nothing Then
				objCtrlFocused.Parent.Focus()
				objCtrlFocused.Focus()
			End If

			Me.IsActivated = True
			' The control is shown only after the walk has finished.
			Me.Visible = True
		End If
	End Sub
End Class
