Imports System.Windows.Controls

Namespace GaldeLio.Common6.API
    ''' <summary>A main window of a program: the panel its layout's tiles are placed on.</summary>
    Public Interface IMainWindowBasic
        ReadOnly Property ContainingPanel As Panel
    End Interface
End Namespace
