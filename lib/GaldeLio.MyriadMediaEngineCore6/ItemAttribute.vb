Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A station attribute a media item carries: the station, the kind, which slot of that kind
    ''' (from 1) and the attribute's number.
    ''' </summary>
    Public Class ItemAttribute
        Public Property StationId As Integer
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property AttributeIndex As Integer
        Public Property AttributeNumber As Integer

        Public Sub New()
        End Sub

        Public Sub New(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeIndex As Integer, attributeNumber As Integer)
            Me.StationId = stationId
            Me.AttributeType = attributeType
            Me.AttributeIndex = attributeIndex
            Me.AttributeNumber = attributeNumber
        End Sub
    End Class
End Namespace
