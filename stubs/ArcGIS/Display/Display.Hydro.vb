' Stand-in for the host's ESRI.ArcGIS.Display library: the screen display and its transformation
' from screen pixels to map coordinates (identity unless set), and the cancel tracker.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Partial Public Interface IDisplayTransformation
        Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint
    End Interface

    Partial Public Interface IScreenDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

    Partial Public Interface IAppDisplay
        Inherits IScreenDisplay
        ReadOnly Property FocusScreen As IScreenDisplay
    End Interface

    ''' <summary>Map units per pixel and the map position of pixel (0, 0); unless they are set,
    ''' a pixel's map coordinates are its own (x, y).</summary>
    Partial Public Class DisplayTransformationClass
        Implements IDisplayTransformation

        Public Property Resolution As Double = 1
        Public Property OriginX As Double
        Public Property OriginY As Double

        Public Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim p As New PointClass()
            p.PutCoords(OriginX + X * Resolution, OriginY + Y * Resolution)
            Return p
        End Function
    End Class

    Partial Public Class AppDisplayClass
        Implements IAppDisplay, IScreenDisplay

        Private ReadOnly m_transformation As New DisplayTransformationClass() With {.Resolution = 1}

        Public ReadOnly Property FocusScreen As IScreenDisplay Implements IAppDisplay.FocusScreen
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return m_transformation
            End Get
        End Property
    End Class

    ''' <summary>Goes on until Cancel is called.</summary>
    Partial Public Class CancelTracker
        Implements ITrackCancel

        Private m_cancelled As Boolean

        Public Sub Cancel() Implements ITrackCancel.Cancel
            m_cancelled = True
        End Sub

        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Return Not m_cancelled
        End Function
    End Class

    Partial Public Class CancelTrackerClass
        Inherits CancelTracker
    End Class

End Namespace
