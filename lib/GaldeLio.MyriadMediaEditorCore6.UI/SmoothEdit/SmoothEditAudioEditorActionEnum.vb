Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>The part of an item an audio editor action works on.</summary>
    Public Enum SmoothEditAudioEditorActionEnum
        EntireItem
        Cut
        Crop
    End Enum
End Namespace
