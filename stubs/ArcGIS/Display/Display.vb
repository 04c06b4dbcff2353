' Stand-in for the host's display library (ESRI.ArcGIS.Display): colours as plain state.
Namespace ESRI.ArcGIS.Display

    Partial Public Interface IColor
        Property RGB As Integer
    End Interface

    Partial Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Partial Public Class RgbColorClass
        Implements IRgbColor

        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue

        ''' <summary>The colour as one number, red in the low byte.</summary>
        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return (Red And 255) Or ((Green And 255) << 8) Or ((Blue And 255) << 16)
            End Get
            Set(ByVal value As Integer)
                Red = value And 255
                Green = (value >> 8) And 255
                Blue = (value >> 16) And 255
            End Set
        End Property
    End Class

    Public Class RgbColor
        Inherits RgbColorClass
    End Class

End Namespace
