' Persists twenty on/off display flags under a per-user registry key, one string value per flag,
' named after the matching winConfig.eDataFields member. Load must run before Save because Save
' writes through the key that Load opens.
Imports Microsoft.Win32

Public Class clsConfig

	Private Shared RegKey As RegistryKey
	Public Shared DataFields(19) As Boolean

	Public Shared Sub Load()

		Try
			Dim bDefault As Boolean

			' Check if we have any settings saved.
			bDefault = False

			' Open the Registry key used to store our settings.
			RegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\PellaRa\SelectedInfo\Config", True)

			If RegKey Is Nothing Then

				' A missing key is created writable and marks a first run, so the defaults below
				' apply.
				RegKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\PellaRa\SelectedInfo\Config", True)
				bDefault = True

			End If

			For i As Integer = 0 To 19 Step 1
				Dim DataField As String = System.Enum.GetName(GetType(winConfig.eDataFields), i)

				' Values are stored as "True"/"False" strings; an absent value reads as "False"
				' and turns the flag off.
				DataFields(i) = CBool(RegKey.GetValue(DataField, "False"))

			Next

			' On a freshly created key these reads find nothing and fall back to "True", so Year
			' and imdbRating start enabled.
			If bDefault = True Then
				' Default view.
				DataFields(winConfig.eDataFields.Year) = CBool(RegKey.GetValue("Year", "True"))
				DataFields(winConfig.eDataFields.imdbRating) = CBool(RegKey.GetValue("Year", "True"))
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Public Shared Sub Save()

		Try

			For i As Integer = 0 To 19 Step 1
				Dim DataField As String

				DataField = System.Enum.GetName(GetType(winConfig.eDataFields), i)

				RegKey.SetValue(DataField, DataFields(i).ToString, RegistryValueKind.String)
			Next

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

End Class
