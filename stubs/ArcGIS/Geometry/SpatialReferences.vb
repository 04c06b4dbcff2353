' Stand-in for the host's spatial reference coclasses (ESRI.ArcGIS.Geometry): projected,
' geographic and unknown coordinate systems as plain objects with a name, units, a false origin
' and a resolution; the environment that reads one from a projection (.prj) file.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>What every coordinate system holds: its name, Z unit, false origin and units per
    ''' map unit (the resolution's inverse).</summary>
    Public MustInherit Class SpatialReferenceBase
        Implements ISpatialReference

        Private m_falseX As Double = -100000000, m_falseY As Double = -100000000, m_units As Double = 10000

        Public Property Name As String Implements ISpatialReference.Name
        Public Property ZCoordinateUnit As ILinearUnit Implements ISpatialReference.ZCoordinateUnit

        Public Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double) Implements ISpatialReference.GetFalseOriginAndUnits
            falseX = m_falseX : falseY = m_falseY : xyUnits = m_units
        End Sub

        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) Implements ISpatialReference.SetFalseOriginAndUnits
            m_falseX = falseX : m_falseY = falseY : m_units = xyUnits
        End Sub

        ''' <summary>The XY domain: from the false origin, 2^53 resolution steps wide.</summary>
        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            Dim span As Double = 9007199254740990.0 / m_units
            XMin = m_falseX : XMax = m_falseX + span
            YMin = m_falseY : YMax = m_falseY + span
        End Sub
    End Class

    Partial Public Class ProjectedCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IProjectedCoordinateSystem3
        Public Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
    End Class

    Partial Public Class GeographicCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IGeographicCoordinateSystem2
        Public Property CoordinateUnit As IAngularUnit Implements IGeographicCoordinateSystem.CoordinateUnit
    End Class

    Partial Public Class UnknownCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IUnknownCoordinateSystem
        Public Sub New()
            Name = "Unknown"
        End Sub
    End Class

    Partial Public Class LinearUnitClass
        Implements ILinearUnit
        Public Property Name As String Implements IUnit.Name
        Public Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit

        Public ReadOnly Property ConversionFactor As Double Implements IUnit.ConversionFactor
            Get
                Return MetersPerUnit
            End Get
        End Property
    End Class

    Partial Public Class AngularUnitClass
        Implements IAngularUnit
        Public Property Name As String Implements IUnit.Name
        ''' <summary>Radians per unit.</summary>
        Public Property ConversionFactor As Double Implements IUnit.ConversionFactor
    End Class

    ''' <summary>Reads a projection file: a PROJCS gives a projected coordinate system with its
    ''' linear unit, a GEOGCS a geographic one with its angular unit, anything else unknown.</summary>
    Partial Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory3

        Public Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory3.CreateESRISpatialReferenceFromPRJFile
            Return SpatialReferences.FromPrj(IO.File.ReadAllText(prjFile))
        End Function
    End Class

    Partial Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

    ''' <summary>Stand-in plumbing, not part of the host's libraries: spatial references made from
    ''' and written as the data files' text.</summary>
    Public Module SpatialReferences

        ''' <summary>A spatial reference by name: unknown for an empty name or "Unknown", geographic
        ''' (degrees) for a name starting GCS, else projected in the linear unit named (meters when
        ''' none is given).</summary>
        Public Function Create(ByVal name As String, Optional ByVal linearUnit As String = Nothing) As ISpatialReference
            If String.IsNullOrWhiteSpace(name) OrElse name.Equals("Unknown", StringComparison.OrdinalIgnoreCase) Then Return New UnknownCoordinateSystemClass()
            If name.StartsWith("GCS", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrEmpty(linearUnit) Then
                Return New GeographicCoordinateSystemClass() With {.Name = name, .CoordinateUnit = New AngularUnitClass() With {.Name = "Degree", .ConversionFactor = Math.PI / 180}}
            End If
            If String.IsNullOrEmpty(linearUnit) Then linearUnit = "Meter"
            Return New ProjectedCoordinateSystemClass() With {.Name = name, .CoordinateUnit = New LinearUnitClass() With {.Name = linearUnit, .MetersPerUnit = MetersPer(linearUnit)}}
        End Function

        ''' <summary>The text Create reads back: the name, and the linear unit of a projected system.</summary>
        Public Function Describe(ByVal sr As ISpatialReference) As String
            If sr Is Nothing Then Return "Unknown"
            Dim pcs As IProjectedCoordinateSystem = TryCast(sr, IProjectedCoordinateSystem)
            If pcs IsNot Nothing AndAlso pcs.CoordinateUnit IsNot Nothing Then Return sr.Name & " " & pcs.CoordinateUnit.Name
            Return sr.Name
        End Function

        ''' <summary>The spatial reference of a projection file's text (its name, and the factor of
        ''' its last UNIT).</summary>
        Public Function FromPrj(ByVal text As String) As ISpatialReference
            Dim head As Match = Regex.Match(text, "^\s*(PROJCS|GEOGCS)\s*\[\s*""([^""]*)""", RegexOptions.IgnoreCase)
            If Not head.Success Then Return New UnknownCoordinateSystemClass()
            Dim units As MatchCollection = Regex.Matches(text, "UNIT\s*\[\s*""([^""]*)""\s*,\s*([-+0-9.eE]+)", RegexOptions.IgnoreCase)
            Dim unitName As String = Nothing, factor As Double = 1
            If units.Count > 0 Then
                Dim last As Match = units(units.Count - 1)
                unitName = last.Groups(1).Value
                factor = Double.Parse(last.Groups(2).Value, CultureInfo.InvariantCulture)
            End If
            If head.Groups(1).Value.Equals("GEOGCS", StringComparison.OrdinalIgnoreCase) Then
                Return New GeographicCoordinateSystemClass() With {.Name = head.Groups(2).Value, .CoordinateUnit = New AngularUnitClass() With {.Name = If(unitName, "Degree"), .ConversionFactor = If(unitName Is Nothing, Math.PI / 180, factor)}}
            End If
            Return New ProjectedCoordinateSystemClass() With {.Name = head.Groups(2).Value, .CoordinateUnit = New LinearUnitClass() With {.Name = If(unitName, "Meter"), .MetersPerUnit = factor}}
        End Function

        Private Function MetersPer(ByVal unit As String) As Double
            Select Case unit.ToLowerInvariant().Replace(" ", "_")
                Case "foot", "feet", "foot_international" : Return 0.3048
                Case "foot_us", "us_survey_foot" : Return 1200.0 / 3937.0
                Case "kilometer", "kilometre" : Return 1000
                Case "centimeter", "centimetre" : Return 0.01
                Case "mile_us", "mile" : Return 1609.344
            End Select
            Return 1
        End Function

    End Module

End Namespace
