' The Generate partial class adds two enums, one of which gives a second name to an existing
' destination value. HotSpotRegion turns a comma-separated definition string into a shape kind, a
' sequence, a priority and geometry, all set once in its constructor and then exposed through
' read-only properties. Each geometry accessor checks the parsed shape kind and returns a zero
' point (0,0) when that shape does not store the requested value. Callers should read RegionType
' first to know which properties carry real data.
Imports System.Drawing
Imports System.Web
Imports BRIDATOR.Data.DAC
Imports BRIDATOR.Data.Extensions
Imports BRIDATOR.Utilities.Extensions
Imports System.Web.UI.WebControls

Partial Public Class Generate

#Region " Enums "

    Private Enum StemSequenceLayout
        Horizontal = 0
        Vertical
    End Enum

    '''<summary>
    ''' Destination Type
    '''</summary>'
    Public Enum TargetType
        '''<summary>
        ''' VELTADOR platform
        '''</summary>
        EnumVELTADOR
        '''<summary>
        ''' OBVOTIX platform
        '''</summary>
        EnumOBVOTIX
        '''<summary>
        ''' Workshop Preview
        '''</summary>
        EnumWorkshopPreview
        '''<summary>
        ''' Workshop Format
        '''</summary>
        EnumWorkshopFormat
        '''<summary>
        ''' PP platform
        '''</summary>
        EnumPP
        '''<summary>
        ''' XML Export
        '''</summary>
        EnumXML
        ''' <summary>
        ''' EnumITS has the same underlying value as EnumVELTADOR, so the two compare equal and can
        ''' be used in place of each other.
        ''' </summary>
        EnumITS = EnumVELTADOR
    End Enum

#End Region

End Class

'''<summary>
''' Hot Spot information.
'''</summary>
Public Class HotSpotRegion
    ''' <summary>
    ''' Single-precision coordinate pair whose default value (0,0) is what the accessors return as
    ''' their empty result.
    ''' </summary>
    Public Structure HSRPoint
        Dim X As Single
        Dim Y As Single
    End Structure
    ''' <summary>
    ''' Circle is the default, so a string with fewer than three fields or an unknown type letter
    ''' yields a Circle with zero center and radius.
    ''' </summary>
    Private mhsrtRegionType As HSRType = HSRType.Circle
    ''' <summary>
    ''' Holds the two corners for Rectangle or the vertices for Polygon, and stays Nothing for
    ''' Circle and Ellipse.
    ''' </summary>
    Private mhsrpPoints() As HSRPoint
    Private mhsrpCenter As HSRPoint
    Private msngRadius As Single
    Private msngHorizontalRadius As Single
    Private msngVerticalRadius As Single
    Private mintSequence As Integer
    Private mintPriority As Integer
    Enum HSRType
        Circle
        Ellipse
        Rectangle
        Polygon
    End Enum
    Public Sub New(ByVal RegionDefinition As String)
        ' circle:            "seq,pri,C,x,y,rad"
        ' ellipse:           "seq,pri,E,x,y,xrad,yrad"
        ' rectangle:         "seq,pri,R,ulx,uly,lrx,lry"
        ' polygon:           "seq,pri,P,x1,y1,x2,y2...,xn,yn"
        Dim Values() As String
        Dim X As Integer
        Dim PointCount As Integer
        Values = RegionDefinition.Split(","c)
        ' Sequence, priority and type letter must be present, or every field keeps its default.
        ' The shape cases then read fields 3 onward without checking, so the caller must supply
        ' the full count for the chosen shape.
        If Values.GetUpperBound(0) >= 2 Then
            mintSequence = Convert.ToInt32(Values(0))
            mintPriority = Convert.ToInt32(Values(1))
            ' The type letter is matched without regard to case, so "c" and "C" both select a
            ' circle.
            Select Case Values(2).ToUpperInvariant
                Case "C"
                    ' Circle: X,Y center and radius
                    mhsrtRegionType = HSRType.Circle
                    mhsrpCenter.X = Convert.ToSingle(Values(3))
                    mhsrpCenter.Y = Convert.ToSingle(Values(4))
                    msngRadius = Convert.ToSingle(Values(5))
                Case "E"
                    ' Ellipse: X,Y center and x,y radius
                    mhsrtRegionType = HSRType.Ellipse
                    mhsrpCenter.X = Convert.ToSingle(Values(3))
                    mhsrpCenter.Y = Convert.ToSingle(Values(4))
                    msngHorizontalRadius = Convert.ToSingle(Values(5))
                    msngVerticalRadius = Convert.ToSingle(Values(6))
                Case "R"
                    ' Rectangle: X,Y upper left and X,Y lower right
                    mhsrtRegionType = HSRType.Rectangle
                    ReDim mhsrpPoints(1)
                    mhsrpPoints(0).X = Convert.ToSingle(Values(3))
                    mhsrpPoints(0).Y = Convert.ToSingle(Values(4))
                    mhsrpPoints(1).X = Convert.ToSingle(Values(5))
                    mhsrpPoints(1).Y = Convert.ToSingle(Values(6))
                Case "P"
                    ' Polygon: X,Y for each point
                    mhsrtRegionType = HSRType.Polygon
                    ' In "1,2,P,0,0,10,0,10,10" the upper bound is 8, so (8-2)\2 gives 3 points.
                    ' With only "seq,pri,P" the result is 0, and ReDim(-1) creates an empty array.
                    PointCount = (Values.GetUpperBound(0) - 2) \ 2
                    ReDim mhsrpPoints(PointCount - 1)
                    ' An even upper bound means an even number of coordinate values. With an odd
                    ' count the array is still sized but the loop is skipped, so every vertex
                    ' stays at (0,0).
                    If Values.GetUpperBound(0) Mod 2 = 0 Then
                        For X = 1 To PointCount
                            ' Point X reads fields X*2+1 and X*2+2, so point 1 comes from fields 3
                            ' and 4.
                            mhsrpPoints(X - 1).X = Convert.ToSingle(Values(X * 2 + 1))
                            mhsrpPoints(X - 1).Y = Convert.ToSingle(Values(X * 2 + 2))
                        Next
                    End If
            End Select
        End If
    End Sub
    Public ReadOnly Property RegionType() As HSRType
        Get
            Return mhsrtRegionType
        End Get
    End Property
    ''' <summary>
    ''' Only polygons report a count, so a rectangle returns 0 here even though the indexer serves
    ''' its two corners.
    ''' </summary>
    Public ReadOnly Property TotalPoints() As Integer
        Get
            If mhsrtRegionType = HSRType.Polygon Then
                Return mhsrpPoints.Length
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' This is the default property, so region(i) works. A non-point shape or an out-of-range index
    ''' returns (0,0) instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Point(ByVal Index As Integer) As HSRPoint
        Get
            Dim hsrpPoint As HSRPoint
            ' 0-based
            If mhsrtRegionType = HSRType.Polygon OrElse mhsrtRegionType = HSRType.Rectangle Then
                If Index >= 0 AndAlso Index <= mhsrpPoints.GetUpperBound(0) Then
                    Return mhsrpPoints(Index)
                Else
                    Return hsrpPoint
                End If
            Else
                Return hsrpPoint
            End If
        End Get
    End Property
    ''' <summary>
    ''' Set only for circles; an ellipse keeps its radii in HorizontalRadius and VerticalRadius.
    ''' </summary>
    Public ReadOnly Property Radius() As Single
        Get
            Return msngRadius
        End Get
    End Property
    Public ReadOnly Property HorizontalRadius() As Single
        Get
            Return msngHorizontalRadius
        End Get
    End Property
    Public ReadOnly Property VerticalRadius() As Single
        Get
            Return msngVerticalRadius
        End Get
    End Property
    Public ReadOnly Property Center() As HSRPoint
        Get
            Dim hsrpEmpty As HSRPoint
            If mhsrtRegionType = HSRType.Circle OrElse mhsrtRegionType = HSRType.Ellipse Then
                Return mhsrpCenter
            Else
                Return hsrpEmpty
            End If
        End Get
    End Property
    Public ReadOnly Property UpperLeft() As HSRPoint
        Get
            Dim hsrpEmpty As HSRPoint
            If mhsrtRegionType = HSRType.Rectangle Then
                ' The corners come back exactly as parsed, with no reordering, so which corner is
                ' upper-left depends on the input string.
                Return mhsrpPoints(0)
            Else
                Return hsrpEmpty
            End If
        End Get
    End Property
    Public ReadOnly Property LowerRight() As HSRPoint
        Get
            Dim hsrpEmpty As HSRPoint
            If mhsrtRegionType = HSRType.Rectangle Then
                Return mhsrpPoints(1)
            Else
                Return hsrpEmpty
            End If
        End Get
    End Property
    ''' <summary>
    ''' Parsed for any string that passes the three-field check, whatever its shape letter.
    ''' </summary>
    Public ReadOnly Property Sequence() As Integer
        Get
            Return mintSequence
        End Get
    End Property
    Public ReadOnly Property Priority() As Integer
        Get
            Return mintPriority
        End Get
    End Property
End Class
