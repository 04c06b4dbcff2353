' Stand-in for the host's ESRI.ArcGIS.esriSystem progress and cancel contracts.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface ITrackCancel
        Sub Cancel()
        Function [Continue]() As Boolean
    End Interface

    Partial Public Interface IStepProgressor
        Property MinRange As Integer
        Property MaxRange As Integer
        Property StepValue As Integer
        Property Position As Integer
        Property Message As String
        Sub [Step]()
        Sub Show()
        Sub Hide()
    End Interface

    ''' <summary>A progressor holds its range, position and message; showing draws nothing.</summary>
    Partial Public Class StepProgressorClass
        Implements IStepProgressor

        Public Property MinRange As Integer Implements IStepProgressor.MinRange
        Public Property MaxRange As Integer = 100 Implements IStepProgressor.MaxRange
        Public Property StepValue As Integer = 1 Implements IStepProgressor.StepValue
        Public Property Position As Integer Implements IStepProgressor.Position
        Public Property Message As String = "" Implements IStepProgressor.Message
        Public Property Visible As Boolean

        Public Sub [Step]() Implements IStepProgressor.Step
            Position = Math.Min(MaxRange, Position + StepValue)
        End Sub

        Public Sub Show() Implements IStepProgressor.Show
            Visible = True
        End Sub

        Public Sub Hide() Implements IStepProgressor.Hide
            Visible = False
        End Sub
    End Class

End Namespace
