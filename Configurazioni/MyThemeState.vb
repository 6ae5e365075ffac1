Imports DevComponents.DotNetBar.Rendering

''' <summary>
''' Contiene lo stato attivo del tema
''' questo modulo definisce (anche) il tema visuale. Il
''' tema e' un contact informale definito per mappare le
''' caratteristiche base da tenere in conto. I controlli
''' applicativi generici che costituicono il framework SW
''' possono cosi' facilmente uniformarsi al look&style
''' di riferimento.
''' </summary>
Public Module MyThemeState

    ''' <summary>
    ''' Parametro di scala AUTOMATICO di ingrandimento/ridimensionamento nella orizzontale
    ''' </summary>
    ''' <remarks></remarks>
    Public screenScaleWidth As Double = 1

    ''' <summary>
    ''' Parametro di scala AUTOMATICO di ingrandimento/ridimensionamento nella verticale
    ''' </summary>
    ''' <remarks></remarks>
    Public screenScaleHeight As Double = 1

    ''' <summary>
    ''' Created once, when the module is first used. ReadOnly fixes only the reference; any caller
    ''' can still change the renderer's settings.
    ''' </summary>
    Public ReadOnly ThemeRendererStyle As New DevComponents.DotNetBar.Rendering.Office2007Renderer()

    ''' <summary>
    ''' Rappresenta il BackColor dei controlli per MyStyleRegisty.DefaultBackColor
    ''' </summary>
    Public ReadOnly ThemeDefaultBackColor As System.Drawing.Color = System.Drawing.Color.GhostWhite
End Module
