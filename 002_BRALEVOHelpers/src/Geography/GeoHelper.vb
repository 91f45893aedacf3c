Imports System.Runtime.Serialization

Namespace Geography
Public Module GeoHelper

    ''' <summary>
    ''' CalculateDistance treats every value other than Miles as kilometres.
    ''' </summary>
    Public Enum DistanceType
        Miles
        Kilometers
    End Enum

    Public Function IsGeoLocationValid(Latitude As String, Longitude As String) As Boolean
        Dim bIsValid As Boolean = False

        Dim decLat As Double
        Dim decLon As Double

        ' And evaluates both TryParse calls. Parsing follows the current culture, and "NaN" parses
        ' but fails both range checks.
        If Double.TryParse(Latitude, decLat) And Double.TryParse(Longitude, decLon) Then
            Dim bLatIsValid As Boolean = False
            Dim bLonIsValid As Boolean = False

            If decLat >= -90 And decLat <= 90 Then bLatIsValid = True
            If decLon >= -180 And decLon <= 180 Then bLonIsValid = True

            bIsValid = bLatIsValid And bLonIsValid
        End If

        Return bIsValid
    End Function

    Public Function CalculateDistance(ByVal FromPoint As GeoLocationPoint, ByVal ToPoint As GeoLocationPoint, ByVal type As DistanceType) As Double
        '  formula used in this approach  http://en.wikipedia.org/wiki/Haversine_formula

        If FromPoint.IsValid = False Then Throw New Exception("Invalid FromPoint")
        If ToPoint.IsValid = False Then Throw New Exception("Invalid ToPoint")

        ' 3960 and 6371 are earth radii in miles and km. The other two methods use different
        ' constants, so their results differ slightly from this one.
        Dim R As Double = If(type = DistanceType.Miles, 3960, 6371)
        Dim dLat As Double = DegreeToRadian(ToPoint.Latitude - FromPoint.Latitude)
        Dim dLon As Double = DegreeToRadian(ToPoint.Longitude - FromPoint.Longitude)

        Dim a As Double = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) + Math.Cos(DegreeToRadian(FromPoint.Latitude)) * Math.Cos(DegreeToRadian(ToPoint.Latitude)) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2)
        ' Math.Min keeps Asin's input at most 1 when rounding pushes a just above 1, which would
        ' otherwise give NaN.
        Dim c As Double = 2 * Math.Asin(Math.Min(1, Math.Sqrt(a)))
        Dim d As Double = R * c

        Return d

    End Function
    Public Function CalculateDistanceUsingSphericalLawOfCosines(ByVal FromPoint As GeoLocationPoint, ByVal ToPoint As GeoLocationPoint, Optional ByVal unit As Char = "M") As Double
        '  formula used in this approach  
        '
        ' :::   This routine calculates the distance between two points (given the     :::
        ' :::   latitude/longitude of those points). It is being used to calculate     :::
        ' :::   the distance between two locations using GeoDataSource(TM) Products    :::
        '
        '  Definitions:										::
        '    South latitudes are negative, east longitudes are positive			:
        '
        '  Passed to function:									::
        ' :: unit = the unit you desire for results					 :
        ' :: where: "M" is statute miles (default)						::
        ' ::          "K" is kilometers							:::
        ' ::          "N" is nautical miles							::

        If FromPoint.IsValid = False Then Throw New Exception("Invalid FromPoint")
        If ToPoint.IsValid = False Then Throw New Exception("Invalid ToPoint")

        Dim theta As Double = FromPoint.Longitude - ToPoint.Longitude
        Dim dist As Double = Math.Sin(DegreeToRadian(FromPoint.Latitude)) * Math.Sin(DegreeToRadian(ToPoint.Latitude)) + Math.Cos(DegreeToRadian(FromPoint.Latitude)) * Math.Cos(DegreeToRadian(ToPoint.Latitude)) * Math.Cos(DegreeToRadian(theta))
        ' Rounding can put the cosine of two equal points a little above 1, where Acos gives NaN.
        dist = Math.Acos(Math.Min(dist, 1))
        dist = RadianToDegree(dist)
        ' Degrees of arc times 60 give nautical miles, and times 1.1515 statute miles, so 1 degree
        ' is about 69.09 miles.
        dist = dist * 60 * 1.1515

        ' Case-sensitive. Any unit other than "K" or "N" leaves statute miles.
        Select Case unit
            Case "K"
                dist = dist * 1.609344
            Case "N"
                dist = dist * 0.8684
        End Select

        Return dist

    End Function
    Public Function CalculateDistanceUsingHaversine(ByVal FromPoint As GeoLocationPoint, ByVal ToPoint As GeoLocationPoint, Optional ByVal unit As Char = "M") As Double
        ' :::   This routine calculates the distance between two points (given the     :::
        ' :::   latitude/longitude of those points). 
        '
        '  Definitions:										::
        '    South latitudes are negative, east longitudes are positive			:
        '
        '  Passed to function:									::
        ' :: unit = the unit you desire for results					 :
        ' :: where: "M" is statute miles (default)						::
        ' ::          "K" is kilometers							:::
        ' ::          "N" is nautical miles							::

        If FromPoint.IsValid = False Then Throw New Exception("Invalid FromPoint")
        If ToPoint.IsValid = False Then Throw New Exception("Invalid ToPoint")

        Dim R As Double = 6371 ' Radius of the earth in km
        Dim dLat As Double = DegreeToRadian(ToPoint.Latitude - FromPoint.Latitude)  ' deg2rad below
        Dim dLon As Double = DegreeToRadian(ToPoint.Longitude - FromPoint.Longitude)
        Dim a As Double = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) + Math.Cos(DegreeToRadian(FromPoint.Latitude)) * Math.Cos(DegreeToRadian(ToPoint.Latitude)) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2)
        Dim c As Double = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
        Dim d As Double = R * c ' Distance in km

        ' Upper-cased, so "m" and "n" also work. "K" or any unrecognised unit returns kilometres.
        ' For example, 100 km gives 62.1 miles.
        Select Case unit.ToString.ToUpper
            Case "M" : d *= 0.62137119
            Case "N" : d *= 0.5399568
        End Select

        Return d

    End Function

    Private Function DegreeToRadian(ByVal degree As Double) As Double
        ' For example, 180 degrees gives Math.PI.
        Return degree * Math.PI / 180
    End Function

    Private Function RadianToDegree(ByVal radian As Double) As Double
        Return radian / Math.PI * 180
    End Function

End Module

<Serializable()>
<DataContract()>
Public Class GeoLocationPoint
    Sub New()

    End Sub

    Sub New(Latitude As Double, Longitude As Double)
        Me.Latitude = Latitude
        Me.Longitude = Longitude
    End Sub

    <DataMember()>
    Public Property Latitude As Double = 0
    <DataMember()>
    Public Property Longitude As Double = 0
    ''' <summary>
    ''' DataContractSerializer needs a setter here. The value written is discarded and validity is
    ''' always recomputed from the coordinates.
    ''' </summary>
    <DataMember()>
    Public Property IsValid As Boolean
        Get
            ' A latitude or longitude of exactly 0 counts as invalid, as does a new point, and the
            ' distance methods throw for such points.
            If Me.Latitude <> 0 And Me.Longitude <> 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' point must not be Nothing. Only the two coordinates are copied.
    ''' </summary>
    Public Sub CloneFrom(point As GeoLocationPoint)
        Latitude = point.Latitude
        Longitude = point.Longitude
    End Sub

End Class

End Namespace
