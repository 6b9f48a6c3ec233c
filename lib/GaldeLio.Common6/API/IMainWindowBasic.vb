Imports System.Windows.Controls

Namespace GaldeLio.Common6.API
    ''' <summary>A main window of a program: the panel its layout's tiles are placed on.</summary>
    Public Interface IMainWindowBasic
        ReadOnly Property ContainingPanel As Panel
        ''' <summary>Closes the windows opened over this one (they work with the user's preferences); unless ownedWindowsOnly, this window too.</summary>
        Sub CloseMainWindow(ownedWindowsOnly As Boolean)
    End Interface
End Namespace
