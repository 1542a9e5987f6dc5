' Lets a user place filter blocks on a canvas, wire one block's output port to another block's
' input port by dragging, move blocks, and delete blocks or links. Each link is stored in Patches,
' and LinesRedraw rebuilds every curve on LineLayer from that list after each change and on each
' mouse move, so the curves shown always follow the stored links. A drag starts with a mouse-down
' on one port, which records that end and shows a straight temporary line. It is completed by a
' mouse-up on the opposite kind of port, which goes through SaveLine. GetChains turns the stored
' links into, for each output block, the list of blocks feeding it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports SignalRouter

Public Class SignalTracer
    Public Event DeleteFilterEvent(ByVal FilterName As String)

    Dim ID As Integer = 0
    ''' <summary>
    ''' Each entry is {name, source block, target block, flag}, where the name reads "From
    ''' &lt;source&gt;_out to &lt;target&gt;_in" and the flag makes LinesRedraw draw the link red
    ''' instead of black; SaveLine always stores False.
    ''' </summary>
    Dim Patches As New List(Of Object)
    Dim TempLineFrom As Object
    Dim TempLineTo As Object
    Dim TempLine As Line
    Dim IsLineDrawing As Boolean = False
    Dim OnLine As Boolean = False
    Private Property ListBox1

    ''' <summary>
    ''' Only the stored link is removed; its curve stays on LineLayer until the next LinesRedraw,
    ''' such as on the next mouse move over FilterLayer.
    ''' </summary>
    Sub LineRightClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim curPath = TryCast(sender, Path)
        RemoveLine(curPath.Name)
    End Sub

    Sub LineMouseLeave(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If OnLine = False Then
            Dim curPath = TryCast(sender, Path)
            LineLayer.Children.Remove(curPath)
            curPath.Stroke = Brushes.Black
            LineLayer.Children.Add(curPath)
            OnLine = True
        End If
    End Sub

    ''' <summary>
    ''' Draws one cubic Bezier whose control points sit 30 units right of the start and 30 units
    ''' left of the end, so the link leaves the output and enters the input horizontally; from
    ''' (224,80) to (300,150) the points are (254,80), (270,150) and (300,150).
    ''' </summary>
    Sub MakeLine(ByVal LineName As String, ByVal X1 As Double, _
                 ByVal X2 As Double, ByVal Y1 As Double, _
                 ByVal Y2 As Double, ByVal BrushColor As Brush)


        Dim myPathFigure As New PathFigure()
        myPathFigure.StartPoint = New Point(X1, Y1)

        ' Create a collection of BezierSegments and polybeziersegment.  
        Dim myPointCollection As New PointCollection()
        myPointCollection.Add(New Point(X1 + 30, Y1))
        myPointCollection.Add(New Point(X2 - 30, Y2))
        myPointCollection.Add(New Point(X2, Y2))

        Dim myPolyBezierSegment As New PolyBezierSegment()
        myPolyBezierSegment.Points = myPointCollection
        Dim mySegmentCollection As New PathSegmentCollection()
        mySegmentCollection.Add(myPolyBezierSegment)

        myPathFigure.Segments = mySegmentCollection

        Dim myPathFigureCollection As New PathFigureCollection()
        myPathFigureCollection.Add(myPathFigure)

        Dim myPathGeometry As New PathGeometry()
        myPathGeometry.Figures = (myPathFigureCollection)

        Dim myPath As New Path()
        myPath.Stroke = BrushColor
        myPath.StrokeThickness = 2
        myPath.Data = myPathGeometry
        ' Spaces are stripped because WPF element names cannot contain them, and RemoveLine strips
        ' them from both sides before comparing, so "From A_out to B_in" becomes "FromA_outtoB_in"
        ' and still matches its Patches entry.
        myPath.Name = Replace(LineName, " ", "")
        AddHandler myPath.MouseRightButtonDown, AddressOf LineRightClick
        LineLayer.Children.Add(myPath)
    End Sub

    Sub LinesRedraw()
        ' Every path is discarded and rebuilt, so any link removed from Patches disappears here.
        LineLayer.Children.Clear()
        For Each Line As Object() In Patches
            ' These offsets match those in OutMD and InMD, so a saved link starts where its
            ' temporary line did; a block at left 100, top 50 gives an output point of (224,80)
            ' and an input point of (95,80).
            Dim X1 As Double = Canvas.GetLeft(Line(1)) + 124
            Dim X2 As Double = Canvas.GetLeft(Line(2)) - 5
            Dim Y1 As Double = Canvas.GetTop(Line(1)) + 30
            Dim Y2 As Double = Canvas.GetTop(Line(2)) + 30
            If Line(3) Then
                MakeLine(Line(0), X1, X2, Y1, Y2, Brushes.Red)
            Else
                MakeLine(Line(0), X1, X2, Y1, Y2, Brushes.Black)
            End If
        Next
    End Sub

    Sub SaveLine(ByRef PatchFrom As Object, ByRef PatchTo As Object)
        Try
            Dim PatchName As String = "From " & PatchFrom.FilterName & "_out to " & PatchTo.FilterName & "_in"
            Dim IsDuplicate As Boolean = False
            ' IsDuplicate is True when a link with this name already exists, and then nothing is
            ' added.
            For Each Line As Object() In Patches
                If Line(0) = PatchName Then
                    IsDuplicate = True
                    Exit For
                End If
            Next
            ' A link whose source and target share a FilterName is rejected, so a block cannot be
            ' wired to itself.
            If IsDuplicate = False And Not PatchFrom.FilterName = PatchTo.FilterName Then
                Patches.Add({PatchName, PatchFrom, PatchTo, False})
            End If
            ' This redraw runs even when nothing was added; the temporary line is not removed here
            ' and is left to CancelLine.
            LinesRedraw()
        Catch ex As Exception

        End Try
    End Sub

    Sub RemoveLine(ByVal LineName As String)
        ' The loop runs backwards so RemoveAt does not shift entries that are still to be checked.
        For i As Integer = Patches.Count - 1 To 0 Step -1
            If Replace(Patches(i)(0), " ", "") = Replace(LineName, " ", "") Then
                Patches.RemoveAt(i)
            End If
        Next
    End Sub

    Sub CanvasMouseUp() Handles FilterLayer.MouseUp
        'stop making line if not connected to a inbox
        CancelLine()
        LinesRedraw()
    End Sub

    Sub CanvasMouseMove() Handles FilterLayer.MouseMove
        If IsLineDrawing = True Then
            TempLine.X2 = Mouse.GetPosition(FilterLayer).X + 1
            TempLine.Y2 = Mouse.GetPosition(FilterLayer).Y + 1
        End If
        ' While a block body is held, the block is placed at the cursor minus its OffX and OffY,
        ' and the redraw at the end makes its links follow it.
        If MovingFilter IsNot Nothing Then
            Canvas.SetLeft(MovingFilter, Mouse.GetPosition(FilterLayer).X - MovingFilter.OffX)
            Canvas.SetTop(MovingFilter, Mouse.GetPosition(FilterLayer).Y - MovingFilter.OffY)
        End If
        LinesRedraw()
    End Sub

    Sub CancelLine() 'Null Line, stop drawing lines
        If IsLineDrawing = True Then
            IsLineDrawing = False
            FilterLayer.Children.Remove(TempLine)
            TempLine = Nothing
        End If
        LinesRedraw()
    End Sub

    Sub StartLine(ByVal X As Double, ByVal Y As Double)
        'Add new line
        TempLine = New Line
        TempLine.X1 = X
        TempLine.Y1 = Y
        TempLine.X2 = X
        TempLine.Y2 = Y
        TempLine.Stroke = Brushes.Black
        TempLine.IsHitTestVisible = False
        FilterLayer.Children.Add(TempLine)
        IsLineDrawing = True
    End Sub

    ''' <summary>
    ''' Because starting from an input leaves TempLineFrom empty, only a mouse-up on an output
    ''' (OutMU) completes the link, while a mouse-up on another input reaches CancelLine in InMU.
    ''' </summary>
    Sub InMD(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'Line to us, associate a from
        TempLineTo = sender
        TempLineFrom = Nothing
        StartLine(Canvas.GetLeft(sender) - 5, Canvas.GetTop(sender) + 30)

    End Sub

    Sub OutMD(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'Line from us, associate a to
        TempLineTo = Nothing
        TempLineFrom = sender
        StartLine(Canvas.GetLeft(sender) + 124, Canvas.GetTop(sender) + 30)
    End Sub

    Sub InMU(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' An empty TempLineTo means the drag began on an output, so this input becomes the target.
        If TempLineTo Is Nothing Then
            TempLineTo = sender
            SaveLine(TempLineFrom, TempLineTo)
        Else
            'stop making line if not connected to a inbox
            CancelLine()
        End If
    End Sub

    Sub OutMU(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' An empty TempLineFrom means the drag began on an input, so this output becomes the
        ' source.
        If TempLineFrom Is Nothing Then
            TempLineFrom = sender
            SaveLine(TempLineFrom, TempLineTo)
        Else
            'stop making line if not connected to a inbox
            CancelLine()
        End If

    End Sub

    Dim MovingFilter As FilterBlock

    Sub BodyMU(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MovingFilter = Nothing
    End Sub

    Sub BodyMD(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MovingFilter = sender
    End Sub

    Sub BodyMV(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MovingFilter = sender
    End Sub

    Sub DeleteFilter(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' The name is captured before the block leaves the canvas so the event still reports it;
        ' links in either direction are matched by Name without regard to case, and their curves
        ' vanish only at the next redraw.
        Dim FilterName As String = sender.Name
        For i As Integer = Patches.Count - 1 To 0 Step -1
            If LCase(Patches(i)(1).Name) = LCase(sender.Name) Or _
                LCase(Patches(i)(2).Name) = LCase(sender.Name) Then
                Patches.RemoveAt(i)
            End If
        Next
        FilterLayer.Children.Remove(sender)

        RaiseEvent DeleteFilterEvent(FilterName)
    End Sub


    Public Function GetChains() As Dictionary(Of String, List(Of String))
        Dim Previous As New Dictionary(Of String, String)
        Dim Types As New Dictionary(Of String, String)
        For Each Line As Object() In Patches
            ' Only the first link found into a block counts, so if X and Y both feed B, whichever
            ' comes earlier in Patches becomes B's predecessor.
            If Previous.ContainsKey(Line(2).FilterName) = False Then
                Previous.Add(Line(2).FilterName, Line(1).FilterName)
            End If
            If Types.ContainsKey(Line(1).FilterName) = False Then
                Types.Add(Line(1).FilterName, Line(1).FilterType)
            End If
            If Types.ContainsKey(Line(2).FilterName) = False Then
                Types.Add(Line(2).FilterName, Line(2).FilterType)
            End If
        Next

        Dim Current As String = ""
        Dim Chains As New Dictionary(Of String, List(Of String))

        ' Only output blocks with an incoming link have a chain. For A to B to Out, the chain for
        ' Out is [B, A], nearest first. A loop in the wiring ends the walk where it comes back to
        ' a block already in the chain, or to the output itself.
        For Each Key In Previous.Keys
            ' Types(Key) always exists because every link target was added to Types in the same
            ' pass.
            If LCase(Types(Key)) = "output" Then
                Current = Key
                Dim Buffer As New List(Of String)
                ' Each step moves to the predecessor; for Out fed by B and B fed by A, Buffer gets
                ' B and then A, and the walk stops because A has no entry in Previous.
                While Previous.ContainsKey(Current) AndAlso Previous(Current) <> Key AndAlso Not Buffer.Contains(Previous(Current))
                    Buffer.Add(Previous(Current))
                    Current = Previous(Current)
                End While
                Chains.Add(Key, Buffer)
            End If
        Next

        Return Chains
    End Function

    Sub AddFilter(ByVal X As Double, ByVal Y As Double, ByVal FilterName As String, Optional ByVal FilterType As String = "", Optional ByVal FilterSubType As String = "", Optional ByVal FilterOrder As String = "", Optional ByVal FilterFreq As String = "")
        'add new filter block from preference and set FilterName
        Dim NewFilter As New SignalRouter.FilterBlock(FilterName, FilterType, FilterSubType, FilterOrder, FilterFreq)
        ' Name is set to FilterName so that DeleteFilter, which matches on Name, finds the same
        ' links that SaveLine created by FilterName.
        NewFilter.Name = FilterName
        FilterLayer.Children.Add(NewFilter)
        Canvas.SetTop(NewFilter, Y)
        Canvas.SetLeft(NewFilter, X)
        AddHandler NewFilter.InMouseDown, AddressOf InMD
        AddHandler NewFilter.InMouseUp, AddressOf InMU
        AddHandler NewFilter.OutMouseDown, AddressOf OutMD
        AddHandler NewFilter.OutMouseUp, AddressOf OutMU
        AddHandler NewFilter.BodyMouseDown, AddressOf BodyMD
        AddHandler NewFilter.BodyMouseUp, AddressOf BodyMU
        AddHandler NewFilter.BodyMouseMove, AddressOf BodyMV
        AddHandler NewFilter.Delete, AddressOf DeleteFilter
        'ZIndex Lines to the Top
        Panel.SetZIndex(LineLayer, 999)

    End Sub

End Class
