' Stand-in for the AutoItX library, which drives Windows' own window manager. No machine here has
' one, so every window counts as present and active, and the program's window is never hidden
' for want of it. Only the members that SelectedInfo calls are here.

Namespace AutoIt

	Public Class AutoItX

		''' <summary>
		''' The window counts as activated at once.
		''' </summary>
		Public Shared Function WinActivate(Title As String, Text As String) As Integer
			Return 1
		End Function

		''' <summary>
		''' 1: the named window is active.
		''' </summary>
		Public Shared Function WinActive(Title As String, Text As String) As Integer
			Return 1
		End Function

		Public Shared Sub Sleep(Milliseconds As Integer)
			System.Threading.Thread.Sleep(Milliseconds)
		End Sub

	End Class

End Namespace
