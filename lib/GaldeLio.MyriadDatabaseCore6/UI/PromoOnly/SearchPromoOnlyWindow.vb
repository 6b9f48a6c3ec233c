Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6.UI.PromoOnly
    ''' <summary>The window the promo service's catalogue is searched in; no promo service is reached from here, so it opens empty.</summary>
    Public Class SearchPromoOnlyWindow
        Inherits Window
    End Class
End Namespace
