' Draws a WPF audio plot with four parts: a log-frequency grid from 20 Hz to 20 kHz, a dB scale on
' the left and a phase scale on the right, a magnitude curve and a phase curve for each layer, and
' round control points that can be dragged to set dB, frequency and Q. A size change recomputes
' the pixel scales, redraws the grid and labels, replots the curves and rebuilds the control
' points, while Redraw replots the curves only. All mappings share OffsetX, OffsetY, StartPos and
' the three ratio fields. StartPos is set only by the full redraw, so that redraw must run before
' curves or control points are placed. Mouse down picks a control point, and mouse move either
' drags it (left button) or changes its Q (right button). CalcPos then turns the pixel position
' back into values, stores them in ControlPoints and raises OnChange.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Input


''' <summary>
''' Audio data plotting control suitable for parametric EQ, FRD, etc.
''' </summary>

Public Class AudioPlotter
    Inherits UserControl


    ''' <summary>
    ''' Raised from CalcPos on each mouse move during a drag and once more when the drag stops, with
    ''' the control point's key, dB rounded to 0.1, frequency rounded to whole Hz, and Q.
    ''' </summary>
    Public Event OnChange(ByVal Name As String, ByVal dB As Double, ByVal F As Double, ByVal Q As Double)

    ''' <summary>
    ''' One plotted data set, where Frequency, Magnitude and Phase are parallel arrays indexed
    ''' alike. Magnitude is drawn against the dB scale and Phase against the degree scale.
    ''' </summary>
    Public Structure sGraphLayer
        Dim Name As String
        Dim Frequency() As Double
        Dim Magnitude() As Double
        Dim Phase() As Double
        Dim MagnitudeColor As Brush
        Dim PhaseColor As Brush
        ''' <summary>
        ''' Stores the array references as given, so later changes the caller makes to those arrays
        ''' show up at the next Grapher call.
        ''' </summary>
        Sub New(ByVal pName As String, ByVal pMagnitudeColor As Media.Brush, ByVal pPhaseColor As Media.Brush, ByVal pFrequency() As Double, ByVal pMagnitude() As Double, ByVal pPhase() As Double)
            Me.Name = pName
            Me.Frequency = pFrequency
            Me.Magnitude = pMagnitude
            Me.Phase = pPhase
            Me.MagnitudeColor = pMagnitudeColor
            Me.PhaseColor = pPhaseColor

        End Sub
    End Structure

    ''' <summary>
    ''' Grapher draws every layer twice: first all magnitude curves, then all phase curves. Phase
    ''' paths are added later, so they sit above the magnitude paths.
    ''' </summary>
    Public Layers As New List(Of sGraphLayer)

    ''' <summary>
    ''' Grapher only ever sets and handles Magnitude and Phase.
    ''' </summary>
    Enum GraphTypes
        Magnitude
        Phase
        GroupDelay
        Response
    End Enum


    ''' <summary>
    ''' Overwritten by Grapher for each pass, and left at the last pass's value after drawing.
    ''' </summary>
    Public GraphType As GraphTypes
    ''' <summary>
    ''' Entries are "degrees,major flag,label", top row first. They are used only for right-hand
    ''' labels and for the phase row spacing.
    ''' </summary>
    Dim PhaseAxis As New List(Of String)
    ''' <summary>
    ''' Entries are "dB,major flag,label" from 12 down to -48 in 3 dB steps, top row first. That
    ''' gives 21 rows, so each row step is 3 dB.
    ''' </summary>
    Dim MagnitudeAxis As New List(Of String)
    ''' <summary>
    ''' Entries are "index,frequency in Hz,major flag,label". The first and last frequencies (20 and
    ''' 20000) fix the ends of the log scale.
    ''' </summary>
    Dim xAxis As New List(Of String)
    ''' <summary>
    ''' Each key is also set as the Name of its ellipse Path, which is how a mouse hit is traced
    ''' back to its entry. Changes only appear after AddControlPoints runs.
    ''' </summary>
    Public ControlPoints As New Dictionary(Of String, Double()) ' {dB, F, Q}

    ''' <summary>
    ''' True from a successful mouse down on a control point until Ellipse_MoveStop.
    ''' </summary>
    Dim Move As Boolean = False
    Public MoveEllipse As EllipseGeometry
    Public PathEllipse As Path
    ''' <summary>
    ''' Natural log of the first x-axis frequency, ln(20) ≈ 2.996. It is set only in TotalRedraw and
    ''' is zero until then.
    ''' </summary>
    Dim StartPos As Double = 0
    ''' <summary>
    ''' Left and top margins in pixels that hold the dB labels and the axis titles.
    ''' </summary>
    Dim OffsetX As Double = 30
    Dim OffsetY As Double = 30
    Dim EllipseDB As Double
    Dim EllipseFrequency As Double
    ''' <summary>
    ''' Kept in a scaled form where Q = 6 + 5 × EllipseQ, so the starting value 2 stands for Q 16.
    ''' </summary>
    Dim EllipseQ As Double = 2

    ''' <summary>
    ''' Pixels per natural-log unit of frequency, pixels per 3 dB row, and pixels per 90° row.
    ''' </summary>
    Dim xWidthRatio As Double = 0
    Dim yMagnitudeRatio As Double = 0
    Dim yPhaseRatio As Double = 0

    Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Rebuilds the three axis lists from scratch. Grapher calls it before every draw, so these
    ''' entries are the ones the scales are computed from.
    ''' </summary>
    Public Sub DefineAxis()
        xAxis.Clear()
        xAxis.Add("1,20,y,20Hz")
        xAxis.Add("2,30,n,30Hz")
        xAxis.Add("3,40,n,40Hz")
        xAxis.Add("4,50,n,50Hz")
        xAxis.Add("5,60,n,60Hz")
        xAxis.Add("6,70,n,70Hz")
        xAxis.Add("7,80,n,80Hz")
        xAxis.Add("8,90,n,90Hz")
        xAxis.Add("9,100,y,100Hz")
        xAxis.Add("10,200,n,200Hz")
        xAxis.Add("11,300,n,300Hz")
        xAxis.Add("12,400,n,400Hz")
        xAxis.Add("13,500,n,500Hz")
        xAxis.Add("14,600,n,600Hz")
        xAxis.Add("15,700,n,700Hz")
        xAxis.Add("16,800,n,800Hz")
        xAxis.Add("17,900,n,900Hz")
        xAxis.Add("18,1000,y,1kHz")
        xAxis.Add("19,2000,n,2kHz")
        xAxis.Add("20,3000,n,3kHz")
        xAxis.Add("21,4000,n,4kHz")
        xAxis.Add("22,5000,n,5kHz")
        xAxis.Add("23,6000,n,6kHz")
        xAxis.Add("24,7000,n,7kHz")
        xAxis.Add("25,8000,n,8kHz")
        xAxis.Add("26,9000,n,9kHz")
        xAxis.Add("27,10000,y,10kHz")
        xAxis.Add("28,20000,n,20kHz")

        MagnitudeAxis.Clear()
        MagnitudeAxis.Add("12,y,12dB")
        MagnitudeAxis.Add("9,n,9dB")
        MagnitudeAxis.Add("6,y,6dB")
        MagnitudeAxis.Add("3,n,3dB")
        MagnitudeAxis.Add("0,y,0dB")
        MagnitudeAxis.Add("-3,n,-3dB")
        MagnitudeAxis.Add("-6,y,-6dB")
        MagnitudeAxis.Add("-9,n,-9dB")
        MagnitudeAxis.Add("-12,y,-12dB")
        MagnitudeAxis.Add("-15,n,-15dB")
        MagnitudeAxis.Add("-18,y,-18dB")
        MagnitudeAxis.Add("-21,n,-21dB")
        MagnitudeAxis.Add("-24,y,-24dB")
        MagnitudeAxis.Add("-27,n,-27dB")
        MagnitudeAxis.Add("-30,y,-30dB")
        MagnitudeAxis.Add("-33,n,-33dB")
        MagnitudeAxis.Add("-36,y,-36dB")
        MagnitudeAxis.Add("-39,n,-39dB")
        MagnitudeAxis.Add("-42,y,-42dB")
        MagnitudeAxis.Add("-45,n,-45dB")
        MagnitudeAxis.Add("-48,y,-48dB")

        PhaseAxis.Clear()

        PhaseAxis.Add("450,n,450")
        PhaseAxis.Add("360,y,360")
        PhaseAxis.Add("270,n,270")
        PhaseAxis.Add("180,y,180")
        PhaseAxis.Add("90,n,90")
        PhaseAxis.Add("0,y,0")
        PhaseAxis.Add("-90,n,-90")
        PhaseAxis.Add("-180,y,-180")
        PhaseAxis.Add("-270,n,-270")
        PhaseAxis.Add("-360,y,-360")
        PhaseAxis.Add("-450,n,-450")
    End Sub

    ''' <summary>
    ''' If the axis lists are still empty, the indexing in CalcRatios throws and is ignored. Grapher
    ''' refills the lists and recomputes the ratios anyway.
    ''' </summary>
    Private Sub AudioPlotter_SizeChanged() Handles Me.SizeChanged
        Try
            CalcRatios(ActualWidth, ActualHeight)
        Catch ex As Exception

        End Try
        ' The Double sizes are narrowed to Integer here under VB's implicit rounding.
        Grapher(ActualWidth, ActualHeight, Nothing, True)
        AddControlPoints()
    End Sub

    ''' <summary>
    ''' Fills the axis lists with the same entries as DefineAxis. Because Grapher calls DefineAxis
    ''' before each draw, a change made only here is overwritten at the next draw.
    ''' </summary>
    Public Sub AudioPlotter_OnLoad() Handles Me.Loaded
        xAxis.Clear()
        xAxis.Add("1,20,y,20Hz")
        xAxis.Add("2,30,n,30Hz")
        xAxis.Add("3,40,n,40Hz")
        xAxis.Add("4,50,n,50Hz")
        xAxis.Add("5,60,n,60Hz")
        xAxis.Add("6,70,n,70Hz")
        xAxis.Add("7,80,n,80Hz")
        xAxis.Add("8,90,n,90Hz")
        xAxis.Add("9,100,y,100Hz")
        xAxis.Add("10,200,n,200Hz")
        xAxis.Add("11,300,n,300Hz")
        xAxis.Add("12,400,n,400Hz")
        xAxis.Add("13,500,n,500Hz")
        xAxis.Add("14,600,n,600Hz")
        xAxis.Add("15,700,n,700Hz")
        xAxis.Add("16,800,n,800Hz")
        xAxis.Add("17,900,n,900Hz")
        xAxis.Add("18,1000,y,1kHz")
        xAxis.Add("19,2000,n,2kHz")
        xAxis.Add("20,3000,n,3kHz")
        xAxis.Add("21,4000,n,4kHz")
        xAxis.Add("22,5000,n,5kHz")
        xAxis.Add("23,6000,n,6kHz")
        xAxis.Add("24,7000,n,7kHz")
        xAxis.Add("25,8000,n,8kHz")
        xAxis.Add("26,9000,n,9kHz")
        xAxis.Add("27,10000,y,10kHz")
        xAxis.Add("28,20000,n,20kHz")
        MagnitudeAxis.Clear()
        MagnitudeAxis.Add("12,y,12dB")
        MagnitudeAxis.Add("9,n,9dB")
        MagnitudeAxis.Add("6,y,6dB")
        MagnitudeAxis.Add("3,n,3dB")
        MagnitudeAxis.Add("0,y,0dB")
        MagnitudeAxis.Add("-3,n,-3dB")
        MagnitudeAxis.Add("-6,y,-6dB")
        MagnitudeAxis.Add("-9,n,-9dB")
        MagnitudeAxis.Add("-12,y,-12dB")
        MagnitudeAxis.Add("-15,n,-15dB")
        MagnitudeAxis.Add("-18,y,-18dB")
        MagnitudeAxis.Add("-21,n,-21dB")
        MagnitudeAxis.Add("-24,y,-24dB")
        MagnitudeAxis.Add("-27,n,-27dB")
        MagnitudeAxis.Add("-30,y,-30dB")
        MagnitudeAxis.Add("-33,n,-33dB")
        MagnitudeAxis.Add("-36,y,-36dB")
        MagnitudeAxis.Add("-39,n,-39dB")
        MagnitudeAxis.Add("-42,y,-42dB")
        MagnitudeAxis.Add("-45,n,-45dB")
        MagnitudeAxis.Add("-48,y,-48dB")
        PhaseAxis.Clear()
        PhaseAxis.Add("450,n,450")
        PhaseAxis.Add("360,y,360")
        PhaseAxis.Add("270,n,270")
        PhaseAxis.Add("180,y,180")
        PhaseAxis.Add("90,n,90")
        PhaseAxis.Add("0,y,0")
        PhaseAxis.Add("-90,n,-90")
        PhaseAxis.Add("-180,y,-180")
        PhaseAxis.Add("-270,n,-270")
        PhaseAxis.Add("-360,y,-360")
        PhaseAxis.Add("-450,n,-450")
    End Sub

    ''' <summary>
    ''' With width 720 the x ratio is 690 / ln(1000) ≈ 99.9 px per log unit. With height 430 the
    ''' magnitude ratio is 400/20 = 20 px per 3 dB, and the phase ratio is 400/10 = 40 px per 90°. A
    ''' phase row is therefore exactly two magnitude rows.
    ''' </summary>
    Sub CalcRatios(ByVal Width As Double, ByVal Height As Double)
        ' Calculate scales to use when converting from real world values to pixels.
        xWidthRatio = (Width - OffsetX) / (Math.Log(CDbl(xAxis(xAxis.Count - 1).Split(",")(1))) - Math.Log(CDbl(xAxis(0).Split(",")(1))))

        yMagnitudeRatio = (Height - OffsetY) / (MagnitudeAxis.Count - 1)
        yPhaseRatio = (Height - OffsetY) / (PhaseAxis.Count - 1)
    End Sub


    ''' <summary>
    ''' Adds a 9 pt TextBlock to LabelsLayer at the given canvas position. Any Align other than
    ''' "Left" gives right alignment.
    ''' </summary>
    Sub PutLabel(ByVal Text As String, ByVal x As Integer, ByVal y As Integer, ByVal DC As Media.DrawingContext, Optional ByVal Align As String = "Left", Optional ByVal PreferredWidth As Integer = 24)
        Dim TB As New TextBlock()
        TB.Text = Text
        TB.Foreground = Brushes.Black
        TB.TextAlignment = IIf(Align = "Left", Windows.TextAlignment.Left, Windows.TextAlignment.Right)
        TB.FontFamily = New FontFamily("Arial")
        TB.Width = PreferredWidth
        TB.FontSize = 9
        Panel.SetZIndex(TB, 0)
        Canvas.SetTop(TB, y)
        Canvas.SetLeft(TB, x)
        LabelsLayer.Children.Add(TB)
    End Sub


    ''' <summary>
    ''' Builds a figure with one stroked straight segment. Grid lines collect these into a shared
    ''' PathGeometry.
    ''' </summary>
    Function LineMaker(ByVal StartPoint As Point, ByVal EndPoint As Point) As Media.PathFigure
        Dim Figure As New Media.PathFigure()
        Figure.StartPoint = StartPoint
        Figure.Segments.Add(New Media.LineSegment(EndPoint, True))
        Return Figure
    End Function


    ''' <summary>
    ''' Rebuilds the grid and every label. Major lines (flag "y") go to a gray path and minor ones
    ''' to a light-gray path. Only major entries get labels.
    ''' </summary>
    Sub TotalRedraw(ByVal Width As Integer, ByVal Height As Integer, ByVal DC As Media.DrawingContext)
        GridLayer.Children.Clear()
        LabelsLayer.Children.Clear()
        Dim PG As New PathGeometry
        Dim GridGeometry As New PathGeometry
        Dim MajorGridPath As Path
        Dim GridPath As Path
        Dim i As Integer
        Dim Pos As Double = 0

        ' Every x position is measured from this log value. At width 720, 1 kHz lands at 30 +
        ' ln(50) × 99.9 ≈ 421 px.
        StartPos = Math.Log(CDbl(xAxis(0).Split(",")(1)))

        For Each s As String In xAxis
            Pos = (Math.Log(CDbl(s.Split(",")(1))) - StartPos) * xWidthRatio

            If s.Split(",")(2) = "y" Then
                PG.Figures.Add(LineMaker(New Point(OffsetX + Pos, Height), New Point(OffsetX + Pos, OffsetY)))
            Else
                GridGeometry.Figures.Add(LineMaker(New Point(OffsetX + Pos, Height), New Point(OffsetX + Pos, OffsetY)))
            End If
            If s.Split(",")(2) = "y" Then PutLabel(s.Split(",")(3), OffsetX + Pos, Height + 2, DC, "Left", 50)
        Next
        i = 0
        For Each s As String In MagnitudeAxis
            Pos = i * yMagnitudeRatio
            If s.Split(",")(1) = "y" Then
                PG.Figures.Add(LineMaker(New Point(OffsetX, OffsetY + Pos), New Point(Width, OffsetY + Pos)))
            Else
                GridGeometry.Figures.Add(LineMaker(New Point(OffsetX, OffsetY + Pos), New Point(Width, OffsetY + Pos)))
            End If
            ' Right-aligned in a 24 px box ending 2 px left of the grid. The y offset is shifted
            ' up 4 px to centre the 9 pt text on its line.
            If s.Split(",")(1) = "y" Then PutLabel(s.Split(",")(2), OffsetX - 26, Pos + OffsetY - 4, DC, "Right", 24)
            i += 1
        Next

        i = 0
        ' Phase draws no lines of its own. Each phase row falls on every second magnitude row, and
        ' those are the major lines, so the labels sit on the gray grid.
        For Each s As String In PhaseAxis
            Pos = i * yPhaseRatio
            If s.Split(",")(1) = "y" Then PutLabel(s.Split(",")(2), Width + 2, Pos + OffsetY - 4, DC, "Left", 24)
            i += 1
        Next

        GridPath = New Path
        GridPath.Data = GridGeometry
        GridPath.Stroke = Brushes.LightGray
        PG.Freeze()
        MajorGridPath = New Path
        MajorGridPath.Data = PG
        MajorGridPath.Stroke = Brushes.Gray

        PutLabel("F(Hz)", Width - 20, Height + 2, DC, "Left", 24)
        PutLabel("Magnitude (dB)", OffsetX - 27, OffsetY - 15, DC, "Left", 100)
        PutLabel("Phase (deg)", Width - 25, OffsetY - 15, DC, "Left", 100)

        GridLayer.Children.Clear()
        GridLayer.Children.Add(GridPath)
        GridLayer.Children.Add(MajorGridPath)

    End Sub

    ''' <summary>
    ''' Clears the previous curves and plots each layer's magnitude and phase with the current
    ''' scales. Grid and labels are rebuilt only when Redraw is true.
    ''' </summary>
    Sub Grapher(ByVal Width As Integer, ByVal Height As Integer, ByVal DC As Media.DrawingContext, ByVal Redraw As Boolean)
        DefineAxis()
        CalcRatios(Width, Height)

        If Redraw Then
            TotalRedraw(Width, Height, DC)
        End If

        Dim PP As System.Windows.Shapes.Path
        Dim StartFigure As Boolean
        Dim i As Long
        Dim g As System.Windows.Shapes.Path
        StartFigure = True


        Dim Line As Media.StreamGeometry
        Dim XPos As Double = 0
        Dim YPos As Double = 0

        ' Loop through graph children and remove any path objects marked "graph"
        Dim RemoveList As New List(Of Integer)
        ' Indices are collected from last to first and removed in that order, so each removal
        ' leaves the remaining lower indices valid.
        For ChildIndex As Integer = GraphLayer.Children.Count - 1 To 0 Step -1
            PP = TryCast(GraphLayer.Children.Item(ChildIndex), Path)
            If PP.Name = "Graph" Then
                RemoveList.Add(ChildIndex)
            End If
        Next
        For Each z As Integer In RemoveList
            GraphLayer.Children.RemoveAt(z)
        Next


        ' Loop through layers and draw magnitude and phase plots.

        Dim Pass As Integer = 0
        Dim t As sGraphLayer
        For Pass = 0 To 1
            For Each t In Layers
                If Pass = 0 Then GraphType = GraphTypes.Magnitude
                If Pass = 1 Then GraphType = GraphTypes.Phase
                StartFigure = True

                ' A layer whose frequency and magnitude lengths differ is skipped in both the
                ' magnitude and the phase pass, and one whose phase is missing or of another length
                ' in the phase pass.
                If t.Frequency.Count = t.Magnitude.Count AndAlso (Pass = 0 OrElse (t.Phase IsNot Nothing AndAlso t.Phase.Count = t.Frequency.Count)) Then
                    Line = New Media.StreamGeometry()
                    Using Context = Line.Open()
                        For i = 0 To t.Frequency.Count - 1
                            ' Skipped points leave no gap: LineTo draws straight from the last
                            ' kept point to the next kept one.
                            If t.Frequency(i) < 20 Or t.Frequency(i) > 20000 Then
                                Continue For
                            End If
                            ' Phase within ±720° is kept, but the grid spans only ±450°, so values
                            ' beyond that are drawn above or below the grid area.
                            If GraphType = GraphTypes.Phase AndAlso (t.Phase(i) < -720 Or t.Phase(i) > 720) Then Continue For
                            If GraphType = GraphTypes.Magnitude And (t.Magnitude(i) < -48 Or t.Magnitude(i) > 12) Then Continue For

                            XPos = OffsetX + (Math.Log(t.Frequency(i)) - StartPos) * xWidthRatio

                            If GraphType = GraphTypes.Phase Then
                                ' Phase +450° maps to OffsetY and -450° to OffsetY + 10 rows. The
                                ' 5-row shift puts 0° in the middle.
                                YPos = OffsetY + (-t.Phase(i) / 90) * yPhaseRatio + 5 * yPhaseRatio
                            ElseIf GraphType = GraphTypes.Magnitude Then
                                ' Magnitude 12 dB maps to OffsetY and -48 dB to OffsetY + 20 rows,
                                ' the bottom edge. With a 20 px row, 0 dB lands at 30 + 4 × 20 =
                                ' 110.
                                YPos = OffsetY + ((-t.Magnitude(i)) / 3) * yMagnitudeRatio + 4 * yMagnitudeRatio
                            End If

                            If StartFigure Then
                                Context.BeginFigure(New System.Windows.Point(XPos, YPos), False, False)
                                StartFigure = False
                            Else
                                Context.LineTo(New System.Windows.Point(XPos, YPos), True, True)
                            End If
                        Next

                    End Using
                    Line.Freeze()

                    g = New Path
                    g.Data = Line
                    If Pass = 0 Then
                        g.Stroke = t.MagnitudeColor
                    Else
                        g.Stroke = t.PhaseColor
                    End If
                    g.StrokeThickness = 1
                    ' This name is what the removal loop above looks for on the next call.
                    g.Name = "Graph"
                    GraphLayer.Children.Add(g)

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Replots curves only, reusing the StartPos left by the last full redraw.
    ''' </summary>
    Sub Redraw()
        Grapher(ActualWidth, ActualHeight, Nothing, False)
    End Sub


    ''' <summary>
    ''' Rebuilds one 4 px ellipse per ControlPoints entry, placed with the same mapping as the
    ''' magnitude curves. Q does not affect placement.
    ''' </summary>
    Sub AddControlPoints()
        ControlPointsLayer.Children.Clear()
        Dim dB As Double
        ' These locals shadow the public fields of the same names, so building the ellipses does
        ' not touch the drag fields.
        Dim MoveEllipse As EllipseGeometry
        Dim F As Double
        Dim PathEllipse As Path
        Dim PointName As String
        For Each PointName In ControlPoints.Keys
            dB = ControlPoints(PointName)(0)
            F = ControlPoints(PointName)(1)
            PathEllipse = New Path
            PathEllipse.Name = PointName
            MoveEllipse = New EllipseGeometry(New Point() With {.X = OffsetX + (Math.Log(F) - StartPos) * xWidthRatio, .Y = OffsetY + (-dB / 3) * yMagnitudeRatio + 4 * yMagnitudeRatio}, 4, 4)
            PathEllipse.Data = MoveEllipse
            PathEllipse.Stroke = Brushes.Black
            PathEllipse.Fill = Brushes.Gray
            ControlPointsLayer.Children.Add(PathEllipse)
        Next
    End Sub

    Private Sub xMouseMove(ByVal Sender As Object, ByVal args As MouseEventArgs) Handles PlotGrid.MouseMove

        ' Moving the centre of the unfrozen EllipseGeometry moves the drawn point directly.
        If Move And args.LeftButton = MouseButtonState.Pressed Then
            ' Move ellipse
            Dim MousePos As Point = args.GetPosition(ControlPointsLayer)
            MoveEllipse.Center = MousePos
        ElseIf Move And args.RightButton = MouseButtonState.Pressed And Not (args.LeftButton = MouseButtonState.Pressed) Then
            Dim MousePos As Point = args.GetPosition(ControlPointsLayer)
            ' Q follows the vertical distance of the pointer from the point. 100 px above gives
            ' EllipseQ 1 and Q 11, level gives Q 6, and below gives less than 6.
            EllipseQ = (MoveEllipse.Center.Y - MousePos.Y) / 100
            ' Change Q value.
        ElseIf Move Then
            'End move if mouse is no longer clicked.
            Ellipse_MoveStop()
        End If
        ' Also runs when no point is held. MoveEllipse is then Nothing, and the resulting
        ' exception in CalcPos is caught.
        CalcPos()

    End Sub


    ''' <summary>
    ''' Inverts the pixel mappings for the held point, writes {dB, F, Q} into its ControlPoints
    ''' entry, and raises OnChange.
    ''' </summary>
    Sub CalcPos()
        Dim dB As Double
        Dim F As Double
        Dim Q As Double
        Try
            Dim EllipsePos As Point = MoveEllipse.Center
            ' Resets the black highlight set on mouse down, so the highlight lasts only until the
            ' first move.
            PathEllipse.Fill = Brushes.Gray
            ' Inverse of the magnitude mapping. For y = 110 with a 20 px row, -3 × (110 - 30 - 80)
            ' / 20 gives 0.0 dB.
            EllipseDB = Math.Round(-3 * (EllipsePos.Y - OffsetY - 4 * yMagnitudeRatio) / yMagnitudeRatio, 1)
            ' Inverse of the log X mapping. The result is rounded to whole Hz.
            EllipseFrequency = Math.Round(Math.E ^ (StartPos + (EllipsePos.X - OffsetX) / xWidthRatio))
            dB = EllipseDB
            F = EllipseFrequency
            ' EllipseQ 2 gives Q 16, and EllipseQ 0 gives Q 6.
            Q = 6 + EllipseQ * 5
            ControlPoints(PathEllipse.Name)(0) = dB
            ControlPoints(PathEllipse.Name)(1) = F
            ControlPoints(PathEllipse.Name)(2) = Q
            RaiseEvent OnChange(PathEllipse.Name, dB, F, Q)
        Catch ex As Exception
            ' Any failure here, including no held point, ends the drag.
            Move = False
        End Try

    End Sub
    ''' <summary>
    ''' Commits the final position through CalcPos before the drag fields are cleared.
    ''' </summary>
    Sub Ellipse_MoveStop()
        If Move Then
            CalcPos()
        End If
        Move = False
        MoveEllipse = Nothing
    End Sub

    ''' <summary>
    ''' Releasing any mouse button over the plot ends the drag.
    ''' </summary>
    Private Sub xMouseUp(ByVal Sender As Object, ByVal args As MouseButtonEventArgs) Handles PlotGrid.MouseUp
        Ellipse_MoveStop()
    End Sub


    Private Sub xMouseDown(ByVal Sender As Object, ByVal args As MouseButtonEventArgs) Handles PlotGrid.MouseDown
        ' A second press during a drag, such as adding the right button for Q, keeps the current
        ' point.
        If Move = True Then
            Exit Sub
        End If
        Try
            ' There are three failure cases: nothing hit, a hit that is not a Path, or a name
            ' missing from ControlPoints. Each throws before Move is set and is ignored, so no
            ' drag starts.
            Dim HT As HitTestResult = VisualTreeHelper.HitTest(ControlPointsLayer, Mouse.GetPosition(ControlPointsLayer))
            PathEllipse = TryCast(HT.VisualHit, Path)

            ' Converts the stored Q back to the scaled form, so Q 16 gives 2, and the right-button
            ' drag continues from the stored value.
            EllipseQ = (ControlPoints(PathEllipse.Name)(2) - 6) / 5
            MoveEllipse = CType(PathEllipse.Data, EllipseGeometry)
            PathEllipse.Fill = Brushes.Black
            Move = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Leaving the plot ends the drag, so a drag never carries on after the pointer has left.
    ''' </summary>
    Private Sub xMouseOut() Handles PlotGrid.MouseLeave
        Ellipse_MoveStop()
    End Sub


End Class
