''' <summary>
''' Entry pubblica per recuperare le metriche del tema
''' </summary>
Public Module MyThemeMetrics
    Public Function GetFontStd() As tFont
        ' Each call builds new Font objects from the scale factors current at that moment.
        Return New tFont()
    End Function

    Public Function GetHeightStd() As tHeight
        Return New tHeight()
    End Function
End Module
