Imports System.IO
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.VisualBasic.ApplicationServices

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>Media files are deleted the way DFS shares need (the caller's choice of delete).</summary>
        Public Shared Property UseDFSCompatibility As Boolean

        ''' <summary>The start's exit code when the directory's security areas can't be read.</summary>
        Private Const DIRECTORY_DATABASE_ERROR As Integer = 7

        ''' <summary>
        ''' Checks that the directory holds the security groups the programs log in with; 0 when it
        ''' does, else the start's directory database error code.
        ''' </summary>
        Public Shared Async Function CheckDirectoryAppSecurityAreas(directoryDb As DirectoryDatabase, silentMode As Boolean) As Task(Of Integer)
            Dim groups = Await directoryDb.ReadSecurityGroupsByNameAsync(Nothing, silentMode)
            Return If(groups IsNot Nothing AndAlso groups.Count > 0, 0, DIRECTORY_DATABASE_ERROR)
        End Function

        ''' <summary>The default account comes from the station's cloud settings; with no cloud connection there is none to add.</summary>
        Public Shared Function CreateDefaultUserAccountFromAzureAsync(directoryDb As DirectoryDatabase, silentMode As Boolean) As Task(Of Boolean)
            If Not AzureMethods.AzureStorage.IsConnected Then Return Task.FromResult(False)
            Return directoryDb.WriteContactAsync(New Contact With {.LoginName = AzureMethods.AzureStorage.StationName, .SecurityGroup = MyriadUser.ADMINISTRATOR_SECURITY_GROUP}, silentMode)
        End Function

        ''' <summary>Copies the report templates (Reports folder beside the program) into the data folder's Reports, keeping those already there unless overwrite.</summary>
        Public Shared Sub CopyReportTemplates(info As AssemblyInfo, fileLocations As SharedSettings.FileLocationsClass, overwrite As Boolean, silentMode As Boolean)
            Dim source = Path.Combine(info.DirectoryPath, "Reports")
            If Not Directory.Exists(source) OrElse String.IsNullOrEmpty(fileLocations.Data) Then Return
            Try
                Dim destination = Path.Combine(fileLocations.Data, "Reports")
                Directory.CreateDirectory(destination)
                For Each file In Directory.GetFiles(source)
                    Dim target = Path.Combine(destination, Path.GetFileName(file))
                    If overwrite OrElse Not IO.File.Exists(target) Then IO.File.Copy(file, target, True)
                Next
            Catch ex As IOException
                ReportError("copying the report templates", ex, silentMode)
            End Try
        End Sub

        ''' <summary>Where the item's audio file is missing, points it at the file the shared database keeps for its Media ID.</summary>
        Public Shared Function ResolveMediaItemLocationAsync(item As MediaItem, directoryDb As DirectoryDatabase) As Task
            Dim database = UI.DbCoreUIShared.SharedPrimaryMyriadDatabase
            If item IsNot Nothing AndAlso database IsNot Nothing AndAlso item.MediaId > 0 AndAlso (String.IsNullOrEmpty(item.MediaLocation) OrElse Not IO.File.Exists(item.MediaLocation)) Then
                Dim location = ""
                Try
                    location = database.Media.ReadItemLocation(item.MediaId, MyriadCore6.DataLocations.LocationTypeEnum.PrimaryLocation, True)
                Catch ex As Exception
                    ' A failed read leaves the item's location as it is.
                End Try
                If Not String.IsNullOrEmpty(location) Then item.MediaLocation = location
            End If
            Return Task.CompletedTask
        End Function
    End Class

    Partial Public NotInheritable Class Databases
        Public Shared Function ReadAllDatabaseDescriptions(serverConnectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, timeoutSeconds As Integer, silentMode As Boolean) As List(Of DatabaseDescription)
            Return Task.Run(Function() ReadAllDatabaseDescriptionsAsync(serverConnectionString, databaseType, Nothing, timeoutSeconds, silentMode)).GetAwaiter.GetResult()
        End Function
    End Class

    Partial Public Class StationInfo
        ''' <summary>The station this one is a part of (a split's main station); Nothing for a main station.</summary>
        Public Property ParentStationId As Integer?
        ''' <summary>The station whose schedule this one shares (itself unless a part of another).</summary>
        Public ReadOnly Property FamilyStationId As Integer
            Get
                Return If(ParentStationId, StationId)
            End Get
        End Property
        ''' <summary>The station whose settings this one shares.</summary>
        Public ReadOnly Property FamilySettingsStationId As Integer
            Get
                Return FamilyStationId
            End Get
        End Property
        Public Property IsTrainingStation As Boolean
        Public Property ExternalReference As String = ""
    End Class
End Namespace
