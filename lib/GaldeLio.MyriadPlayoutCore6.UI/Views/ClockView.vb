Imports System.Windows.Threading

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The clock tile: the time now, shown again every second while the tile runs.</summary>
    Public Class ClockView
        Inherits ViewTileBase

        ''' <summary>
        ''' A DispatcherTimer raises Tick on the tile's thread every second. It does not tick until
        ''' StartTile starts it.
        ''' </summary>
        Private WithEvents _Timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}

        Public Overrides Sub StartTile()
            MyBase.StartTile()
            _Timer.Start()
        End Sub

        Public Overrides Sub StopTile(unloading As Boolean)
            ' Only stops the ticks, so a stopped tile keeps the last time it showed until
            ' StartTile runs again.
            _Timer.Stop()
        End Sub

        Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            ' ToLongTimeString formats the time with the current culture's long time pattern.
            Return {Date.Now.ToLongTimeString}
        End Function
    End Class
End Namespace
