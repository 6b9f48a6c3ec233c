Imports System.Windows.Controls

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The log tile: a station's log around now, moved through and acted on by the user and by commands.</summary>
    Partial Public Class LogView
        Inherits UserControl
    End Class
End Namespace
