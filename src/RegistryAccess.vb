Namespace Global.CylaTia.Administration

	Public Class RegistryAccess

		''' <summary>
		''' Reads a string value from the registry, or returns DefaultValue when the key or the value is absent.
		''' </summary>
		''' <param name="KeyPath">Path of the key below the root, such as SOFTWARE\CylaTia\CylaTia</param>
		''' <param name="ValueName">Name of the value to read</param>
		''' <param name="DefaultValue">Value returned when the key or the value is absent</param>
		''' <param name="RootKey">Name of the registry root, such as HKEY_CURRENT_USER; empty for HKEY_LOCAL_MACHINE</param>
		Public Shared Function GetRegistryString(ByVal KeyPath As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal RootKey As String) As String

			If RootKey = "" Then RootKey = "HKEY_LOCAL_MACHINE"

			Dim value As Object = Microsoft.Win32.Registry.GetValue(RootKey & "\" & KeyPath, ValueName, DefaultValue)

			If value Is Nothing Then Return DefaultValue
			Return value.ToString()

		End Function

	End Class

End Namespace
