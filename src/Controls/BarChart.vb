Namespace Controls

    Partial Public Class BarChart

        ''' <summary>
        ''' The builder that draws the chart, chosen by InitializeBuilder from ChartType.
        ''' </summary>
        Private a As Builder

    End Class

End Namespace
