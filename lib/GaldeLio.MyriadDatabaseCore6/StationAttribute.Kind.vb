Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationAttribute
        Public Property ItemType As MediaItemTypes
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum

        Public Sub New()
        End Sub

        ''' <summary>
        ''' BackColor and Aliases are not set by this constructor and keep their defaults.
        ''' </summary>
        Public Sub New(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, description As String)
            Me.StationId = stationId
            Me.ItemType = itemType
            Me.AttributeType = attributeType
            Me.AttributeNumber = attributeNumber
            Me.Description = description
        End Sub

        ''' <summary>The attribute as a media item carries it.</summary>
        Public Function ToItemAttribute() As ItemAttribute
            ' ItemType, Description, BackColor and Aliases are not passed on to the item
            ' attribute.
            Return New ItemAttribute(StationId, AttributeType, 1, AttributeNumber)
        End Function
    End Class
End Namespace
