' Adds to the partial SetupWizard window an Integer-backed enumeration whose five members name the
' quick-setup database types: checking, unknown, installing LocalDB, an existing LocalDB instance,
' or MSSQL.
#Region " Imports "

Imports System.Data.SqlClient


Imports System.Windows

Imports Microsoft

Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Imports GaldeLio.Common6
Imports GaldeLio.Common6.ObservableCollectionBase

Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.MyriadCore

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadDatabaseCore

Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.MyriadDatabaseUI
Imports GaldeLio.MyriadDatabaseCore6.UI.Controls

Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.MyriadPlayoutUI
Imports GaldeLio.MyriadPlayoutCore6.UI.Controls

Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.DirectoryDatabase

Imports Microsoft.Web.WebView2.Core

Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.API
Imports GaldeLio.Publishing6.API.PublishingAPIClient

Imports GaldeLio.Publishing6.PublishingDatabase.DatabaseContext

Imports GaldeLio.Multimedia6
Imports GaldeLio.Multimedia6.ClipMetadataReader
Imports GaldeLio.Multimedia6.ClipMetadataReader.AudioClipMetadataReader.AudioWaveFormat
Imports GaldeLio.Multimedia6.ClipMetadataReader.VideoClipMetadataReader

#End Region

Partial Friend Class SetupWizard
    Inherits System.Windows.Window

#Region "  Quick Setup  "

    ''' <summary>
    ''' Each member has an explicit Integer value, so any conversion of these members to or from
    ''' Integer depends on the numbers assigned here, and renumbering or reordering them changes
    ''' that mapping.
    ''' </summary>
    Public Enum QuickSetupDatabaseTypeEnum As Integer
        ''' <summary>
        ''' Checking has the value zero, so it is what an unassigned variable or field of this enum
        ''' type holds.
        ''' </summary>
        Checking = 0
        Unknown = 1
        InstallLocalDB = 2
        ExistingLocalDBInstance = 3
        MSSQL = 4
    End Enum

#End Region

#Region "  Create Databases   "

#End Region

End Class
