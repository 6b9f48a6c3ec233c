' Stand-in for Lawo's EmberPlusSharp: a parameter's access as its provider states it (Ember+
' parameter contents field 5; read when the provider leaves it out).
Namespace Lawo.EmberPlusSharp.Model
    <Flags>
    Public Enum ParameterAccess
        None = 0
        Read = 1
        Write = 2
        ReadWrite = 3
    End Enum

    Friend Interface IProviderAccess
        Property Access As ParameterAccess
    End Interface

    Partial Public MustInherit Class ParameterBase(Of T)
        Implements IProviderAccess

        Public Property Access As ParameterAccess = ParameterAccess.Read Implements IProviderAccess.Access
    End Class
End Namespace
