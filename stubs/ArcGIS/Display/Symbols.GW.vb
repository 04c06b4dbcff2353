' Stand-in for the host's symbol, colour and colour-ramp coclasses (ESRI.ArcGIS.Display,
' DisplayUI): plain state, nothing is drawn.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Partial Public Class RgbColor
        Public Property Transparency As Byte = 255 Implements IColor.Transparency
    End Class

    Partial Public Class SimpleMarkerSymbolClass
        Implements ISimpleMarkerSymbol, ISymbol
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
    End Class

    Partial Public Class ArrowMarkerSymbolClass
        Implements IArrowMarkerSymbol, ISymbol
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property Style As esriArrowMarkerStyle Implements IArrowMarkerSymbol.Style
    End Class

    Partial Public Class SimpleLineSymbolClass
        Implements ISimpleLineSymbol, ISymbol
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Partial Public Class SimpleFillSymbolClass
        Implements ISimpleFillSymbol, ISymbol
        Public Property Color As IColor Implements ISimpleFillSymbol.Color
        Public Property Outline As ILineSymbol Implements ISimpleFillSymbol.Outline
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    ''' <summary>A ramp of Size random colours with hue, saturation and value in the given ranges;
    ''' the same seed gives the same colours.</summary>
    Partial Public Class RandomColorRampClass
        Implements IRandomColorRamp

        Private m_colors As New List(Of IColor)
        Public Property StartHue As Integer Implements IRandomColorRamp.StartHue
        Public Property EndHue As Integer = 360 Implements IRandomColorRamp.EndHue
        Public Property MinValue As Integer Implements IRandomColorRamp.MinValue
        Public Property MaxValue As Integer = 100 Implements IRandomColorRamp.MaxValue
        Public Property MinSaturation As Integer Implements IRandomColorRamp.MinSaturation
        Public Property MaxSaturation As Integer = 100 Implements IRandomColorRamp.MaxSaturation
        Public Property Size As Integer Implements IRandomColorRamp.Size
        Public Property Seed As Integer Implements IRandomColorRamp.Seed
        Public Property UseSeed As Boolean Implements IRandomColorRamp.UseSeed

        Public ReadOnly Property Color(ByVal index As Integer) As IColor Implements IRandomColorRamp.Color
            Get
                Return m_colors(index)
            End Get
        End Property

        Public Sub CreateRamp(<Runtime.InteropServices.Out> ByRef ok As Boolean) Implements IRandomColorRamp.CreateRamp
            Dim rnd As Random = If(UseSeed, New Random(Seed), New Random())
            m_colors = New List(Of IColor)
            For i As Integer = 0 To Size - 1
                Dim h As Double = StartHue + rnd.NextDouble() * (EndHue - StartHue)
                Dim s As Double = (MinSaturation + rnd.NextDouble() * (MaxSaturation - MinSaturation)) / 100
                Dim v As Double = (MinValue + rnd.NextDouble() * (MaxValue - MinValue)) / 100
                Dim c As Double = v * s, x As Double = c * (1 - Math.Abs((h / 60) Mod 2 - 1)), m As Double = v - c
                Dim r As Double = 0, g As Double = 0, b As Double = 0
                Select Case CInt(Math.Floor(h / 60)) Mod 6
                    Case 0 : r = c : g = x
                    Case 1 : r = x : g = c
                    Case 2 : g = c : b = x
                    Case 3 : g = x : b = c
                    Case 4 : r = x : b = c
                    Case Else : r = c : b = x
                End Select
                m_colors.Add(New RgbColorClass() With {.Red = CInt((r + m) * 255), .Green = CInt((g + m) * 255), .Blue = CInt((b + m) * 255)})
            Next
            ok = Size > 0
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.DisplayUI

    ''' <summary>The symbol selector dialog: with no one to choose, it keeps the symbol given.</summary>
    Partial Public Class SymbolSelectorClass
        Implements ISymbolSelector
        Private ReadOnly m_symbols As New List(Of ESRI.ArcGIS.Display.ISymbol)
        Public Function AddSymbol(ByVal symbol As ESRI.ArcGIS.Display.ISymbol) As Boolean Implements ISymbolSelector.AddSymbol
            m_symbols.Add(symbol)
            Return True
        End Function
        ''' <summary>
        ''' This returns False without showing any dialog, unlike the ArcObjects symbol selector,
        ''' which opens a modal dialog and returns True when the user presses OK. GetSymbolAt
        ''' therefore gives back the symbol that was added, unchanged.
        ''' </summary>
        Public Function SelectSymbol(ByVal hWnd As Integer) As Boolean Implements ISymbolSelector.SelectSymbol
            Return False
        End Function
        Public Function GetSymbolAt(ByVal index As Integer) As ESRI.ArcGIS.Display.ISymbol Implements ISymbolSelector.GetSymbolAt
            Return m_symbols(index)
        End Function
    End Class

End Namespace
