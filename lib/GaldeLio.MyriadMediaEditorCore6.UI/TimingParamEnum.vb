Namespace GaldeLio.MyriadMediaEditorCore6.UI
    ''' <summary>Which point of a timing a timing editor's control sets, plays or nudges.</summary>
    Public Enum TimingParamEnum
        Start
        [End]
        Middle
        Intro
        Segue
        Outro
        JumpTo
        Repeat
    End Enum
End Namespace
