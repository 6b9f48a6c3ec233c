' Settings for the local cache provider: reading starts from a nested element, and all other work
' is left to the base class.
Imports GaldeLio.MyriadSyncCore6

Public Class LocalCacheProviderSettings
	Inherits SyncProviderSettingsBase

	Public Sub New()
	End Sub

	Public Overrides Sub ReadFromXElement(el As XElement)
		' Reading moves down to localCache/settings before the base class reads, but writing does
		' not add those wrapping elements.
		el = el.Element("localCache").Element("settings")
		MyBase.ReadFromXElement(el)
	End Sub

	Public Overrides Function ToXElement(name As String) As XElement
		Return MyBase.ToXElement(name)
	End Function
End Class
