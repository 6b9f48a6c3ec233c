Imports System.IO
Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class SharedSettings
        ''' <summary>
        ''' Where a profile's files are: the data folder (media and users below it), other media
        ''' folders, the local cache, the directory database's name, and the SQL server.
        ''' </summary>
        Partial Public Class FileLocationsClass
            Public Property ProfileName As String = ""
            ''' <summary>
            ''' The root folder that Media, Users and Scripts are combined below. Empty or
            ''' whitespace counts as not set: ValidateDirectories then returns NotSet, and
            ''' ValidateSettings returns Failed.
            ''' </summary>
            Public Property Data As String = ""
            ''' <summary>
            ''' GetMediaItemBaseLocation scans these in list order, and the first range that holds
            ''' the id wins; both ends are inclusive. With ranges 1-100 and 50-200, id 75 gets the
            ''' first path, id 150 the second, and id 300 falls back to Media.
            ''' </summary>
            Public Property AdditionalMediaLocations As New List(Of AdditionalMediaLocation)
            Public Property IsLocalCacheEnabled As Boolean
            Public Property LocalCache As String = ""
            Public Property UseCustomDirectoryName As Boolean
            Public Property CustomDirectoryName As String = ""
            Public Property SqlConnectionSettings As New SqlConnectionSettings

            Public ReadOnly Property Media As String
                Get
                    ' With an empty Data, Path.Combine returns just "Media", a relative path.
                    Return Path.Combine(Data, "Media")
                End Get
            End Property

            Public ReadOnly Property Users As String
                Get
                    Return Path.Combine(Data, "Users")
                End Get
            End Property

            ''' <summary>
            ''' Every property except ProfileName is replaced, and a missing element gives the
            ''' default passed here. The location list is rebuilt, so having no location elements
            ''' leaves it empty. The connection string sits under the root's sqlServer element,
            ''' beside fileLocations.
            ''' </summary>
            Friend Sub LoadFromXml(xDoc As XDocument)
                Data = ReadSettingFromXml(xDoc, "./fileLocations/data", "")
                AdditionalMediaLocations = xDoc.Root.XPathSelectElements("./fileLocations/additionalMediaLocations/location").Select(Function(e) AdditionalMediaLocation.FromXElement(e)).ToList
                IsLocalCacheEnabled = ReadSettingFromXml(xDoc, "./fileLocations/isLocalCacheEnabled", False)
                LocalCache = ReadSettingFromXml(xDoc, "./fileLocations/localCache", "")
                UseCustomDirectoryName = ReadSettingFromXml(xDoc, "./fileLocations/useCustomDirectoryName", False)
                CustomDirectoryName = ReadSettingFromXml(xDoc, "./fileLocations/customDirectoryName", "")
                SqlConnectionSettings = New SqlConnectionSettings(ReadSettingFromXml(xDoc, "./sqlServer/connectionString", ""))
            End Sub

            ''' <summary>
            ''' This writes the same element paths that LoadFromXml reads, so saved settings load
            ''' back unchanged. Each call appends to root, so calling it twice on one root would
            ''' duplicate the elements; SaveProfile always passes a new root.
            ''' </summary>
            Friend Sub StoreIntoXml(root As XElement)
                root.Add(New XElement("fileLocations",
                    Data.ToXElement("data"),
                    New XElement("additionalMediaLocations", AdditionalMediaLocations.Select(Function(l) l.ToXElement())),
                    IsLocalCacheEnabled.ToXElement("isLocalCacheEnabled"),
                    LocalCache.ToXElement("localCache"),
                    UseCustomDirectoryName.ToXElement("useCustomDirectoryName"),
                    CustomDirectoryName.ToXElement("customDirectoryName")))
                root.Add(New XElement("sqlServer", SqlConnectionSettings.ConnectionString.ToXElement("connectionString")))
            End Sub
        End Class
    End Class
End Namespace
