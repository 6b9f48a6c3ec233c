Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A station attribute a media item carries: station, kind and number.</summary>
    Public Class ItemAttribute
        Public Property StationId As Integer
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property AttributeIndex As Integer
    End Class
End Namespace
