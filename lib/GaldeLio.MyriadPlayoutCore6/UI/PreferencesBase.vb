Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>Any set of a user's preferences kept in a preferences file.</summary>
    Public MustInherit Class PreferencesBase
    End Class
End Namespace
