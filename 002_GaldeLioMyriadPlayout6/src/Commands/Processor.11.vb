' Declares, inside the partial command processor, a holder that groups a running command's
' caption, text and source with the media item, executioner and start and end dates it relates to.
Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Windows.Threading
Imports GaldeLio.Common6.Logging
Imports GaldeLio.Common6.Messages.Enums
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Enums
Imports GaldeLio.MyriadCore6.Extensions
Imports GaldeLio.MyriadDatabaseCore6.Enums
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Enums
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Enums

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Pure property bag with no logic, so every value is whatever its creator assigns.
    ''' </summary>
    Public Class RunningCommandInfo

        Property CommandCaption As String
        Property CommandText As String
        ''' <summary>
        ''' Friend members are reachable only within this assembly.
        ''' </summary>
        Friend Property MediaItem As MediaItem
        Property Source As CommandSourceEnum
        Property SourceReference As Integer
        Friend Property Executioner As Executioner
        Friend Property StartDateTimeUtc As Date
        Friend Property EndDateTimeUtc As Date

    End Class


End Class
End Namespace
