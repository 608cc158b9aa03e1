Namespace ProgressBarSample

    ''' <summary>
    ''' Members have no explicit values, so they take 0 through 5 in declaration order; reordering
    ''' them changes their underlying numbers.
    ''' </summary>
    Public Enum ProgressBarDisplayMode
        NoText
        Percentage
        CurrProgress
        CustomText
        TextAndPercentage
        TextAndCurrProgress
    End Enum
End Namespace
