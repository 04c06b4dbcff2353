' Stand-in for the host's display contracts (ESRI.ArcGIS.Display) as the groundwater part calls
' them: symbols, colours, colour ramps, the screen display and its transformation.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
        esriSLSDash = 1
        esriSLSDot = 2
        esriSLSDashDot = 3
        esriSLSDashDotDot = 4
        esriSLSNull = 5
        esriSLSInsideFrame = 6
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSNull = 1
        esriSFSHollow = 1
        esriSFSHorizontal = 2
        esriSFSVertical = 3
        esriSFSForwardDiagonal = 4
        esriSFSBackwardDiagonal = 5
        esriSFSCross = 6
        esriSFSDiagonalCross = 7
    End Enum

    Public Enum esriArrowMarkerStyle
        esriAMSPlain = 0
    End Enum

    Partial Public Interface IColor
        Property Transparency As Byte
    End Interface

    Partial Public Interface ISymbol
    End Interface

    Partial Public Interface IMarkerSymbol
        Property Color As IColor
        Property Size As Double
        Property Angle As Double
    End Interface

    Partial Public Interface ILineSymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Partial Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
    End Interface

    Partial Public Interface IArrowMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriArrowMarkerStyle
    End Interface

    Partial Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    Partial Public Interface ISimpleFillSymbol
        Property Color As IColor
        Property Outline As ILineSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Partial Public Interface IRandomColorRamp
        Property StartHue As Integer
        Property EndHue As Integer
        Property MinValue As Integer
        Property MaxValue As Integer
        Property MinSaturation As Integer
        Property MaxSaturation As Integer
        Property Size As Integer
        Property Seed As Integer
        Property UseSeed As Boolean
        ReadOnly Property Color(ByVal index As Integer) As IColor
        Sub CreateRamp(<Runtime.InteropServices.Out> ByRef ok As Boolean)
    End Interface

    Partial Public Interface IDisplayTransformation
        Sub TransformRect(ByVal rect As IEnvelope, ByRef deviceRect As tagRECT, ByVal options As Integer)
    End Interface

    Partial Public Interface INewEnvelopeFeedback
        Function [Stop]() As IEnvelope
    End Interface

    Partial Public Class DisplayTransformationClass
        ''' <summary>The pixel rectangle of a map envelope (the inverse of ToMapPoint), or with
        ''' option 4 (to map) the map envelope of the pixel rectangle.</summary>
        Public Sub TransformRect(ByVal rect As IEnvelope, ByRef deviceRect As tagRECT, ByVal options As Integer) Implements IDisplayTransformation.TransformRect
            If (options And 4) <> 0 Then
                Dim x1 As Double = OriginX + deviceRect.left * Resolution, x2 As Double = OriginX + deviceRect.right * Resolution
                Dim y1 As Double = OriginY + deviceRect.top * Resolution, y2 As Double = OriginY + deviceRect.bottom * Resolution
                rect.PutCoords(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2))
                Return
            End If
            ' Device rows here grow with map y: top comes from YMin and bottom from YMax, and 4 is
            ' the only option bit read. The public transformation counts device rows downward from
            ' the top of the visible bounds.
            deviceRect.left = CInt((rect.XMin - OriginX) / Resolution)
            deviceRect.right = CInt((rect.XMax - OriginX) / Resolution)
            deviceRect.top = CInt((rect.YMin - OriginY) / Resolution)
            deviceRect.bottom = CInt((rect.YMax - OriginY) / Resolution)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.DisplayUI

    Partial Public Interface ISymbolSelector
        Function AddSymbol(ByVal symbol As ESRI.ArcGIS.Display.ISymbol) As Boolean
        Function SelectSymbol(ByVal hWnd As Integer) As Boolean
        Function GetSymbolAt(ByVal index As Integer) As ESRI.ArcGIS.Display.ISymbol
    End Interface

End Namespace
