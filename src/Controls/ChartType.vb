' Lists the chart styles: bar and cylinder, each with a gradient variant, and pie.
Namespace Controls
    Public Enum ChartType
        BarChart
        BarChartGradient
        CylinderChart
        CylinderChartGradient
        PieChart
    End Enum
End Namespace
