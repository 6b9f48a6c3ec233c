Namespace GaldeLio.Common6
    ''' <summary>The currency symbols prices are shown with.</summary>
    Public Enum CurrencyEnum
        PoundSymbol
        EuroSymbol
        DollarSymbol
        JapaneseYen
    End Enum
End Namespace
