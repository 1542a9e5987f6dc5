' A WPF block control shows a filter's name, type, subtype, order and frequency. It turns mouse
' activity on its input port, output port and body into events for its owner, which handles
' dragging, wiring and removal. Left-button down on the body records the grab point in OffX/OffY
' and sets Move. While Move is true, mouse movement raises BodyMouseMove. Mouse up, or the cursor
' leaving R1, clears Move.
Imports Microsoft.Win32
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class FilterBlock


    ''' <summary>
    ''' Every event is raised with Me as sender and Nothing as its arguments, so handlers must
    ''' identify the block through sender and cannot read e.
    ''' </summary>
    Public Event InMouseDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event InMouseUp(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event OutMouseDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event OutMouseUp(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BodyMouseDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BodyMouseUp(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BodyMouseMove(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event Delete(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public FilterName As String
    Public FilterType As String
    ''' <summary>
    ''' OffX and OffY hold the cursor position relative to this block at the moment MDown started a
    ''' drag.
    ''' </summary>
    Public OffX As Double
    Public OffY As Double

    ''' <summary>
    ''' When MoveAllowed is False, MDown, MUp and MMove return at once and leave Move unchanged.
    ''' </summary>
    Public MoveAllowed As Boolean = True
    Public Move As Boolean = False
    Public Sub New(ByVal Name As String, Optional ByVal Type As String = "", Optional ByVal FilterSubType As String = "", Optional ByVal FilterOrder As String = "", Optional ByVal FilterFreq As String = "")
       
        InitializeComponent()


        ' The label wraps the name in brackets, so "LP1" displays as "[LP1]", while FilterName
        ' keeps the bare name.
        FName.Content = "[" & Name & "]"
        Ftype.Content = Type

        FSubType.Content = FilterSubType
        FOrder.Content = FilterOrder
        FFreq.Content = FilterFreq

        FilterName = Name
        FilterType = Type

    End Sub

    ''' <summary>
    ''' This handler and InPort_MouseDown both handle InPort.MouseDown, so a press on the port also
    ''' clears Move.
    ''' </summary>
    Public Sub InPort_MD() Handles InPort.MouseDown
        RaiseEvent InMouseDown(Me, Nothing)
    End Sub
    Public Sub InPort_MU() Handles InPort.MouseUp
        RaiseEvent InMouseUp(Me, Nothing)
    End Sub

    Public Sub OutPort_MD() Handles OutPort.MouseDown
        RaiseEvent OutMouseDown(Me, Nothing)
    End Sub
    Public Sub OutPort_MU() Handles OutPort.MouseUp
        RaiseEvent OutMouseUp(Me, Nothing)
    End Sub

    Public Sub InPort_MouseEnter() Handles InPort.MouseEnter
        ' Hovering halves the port fill's opacity, and MouseLeave restores it to 1.
        InPort.Fill.Opacity = 0.5
    End Sub
    Public Sub InPort_MouseLeave() Handles InPort.MouseLeave
        InPort.Fill.Opacity = 1
    End Sub
    Public Sub OutPort_MouseEnter() Handles OutPort.MouseEnter
        OutPort.Fill.Opacity = 0.5
    End Sub
    Public Sub OutPort_MouseLeave() Handles OutPort.MouseLeave
        OutPort.Fill.Opacity = 1
    End Sub
    Public Sub InPort_MouseDown() Handles InPort.MouseDown
        Move = False

    End Sub

    ''' <summary>
    ''' Expects a Canvas parent. For example, with its own Z of 0 and siblings at 2 then 5, ZOrder
    ''' becomes 3, then 6, and the block is set to 7.
    ''' </summary>
    Public Sub BringToFront()
        Dim ZOrder As Integer = Panel.GetZIndex(Me)
        Dim p As Canvas = TryCast(Me.Parent, Canvas)

        Dim c As UIElement
        For Each c In p.Children
            If Panel.GetZIndex(c) > ZOrder Then ZOrder = Panel.GetZIndex(c) + 1
        Next
        Panel.SetZIndex(Me, ZOrder + 1)
    End Sub
    ''' <summary>
    ''' A right-button press on any body part asks the owner to delete this block, and any exception
    ''' from a handler is swallowed.
    ''' </summary>
    Public Sub MDelete() Handles R1.PreviewMouseRightButtonDown, Ftype.PreviewMouseRightButtonDown, FOrder.PreviewMouseRightButtonDown, FFreq.PreviewMouseRightButtonDown, FSubType.PreviewMouseRightButtonDown, FName.PreviewMouseRightButtonDown
        Try
            RaiseEvent Delete(Me, Nothing)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub MDown() Handles R1.MouseLeftButtonDown, Ftype.MouseLeftButtonDown, FOrder.MouseLeftButtonDown, FFreq.MouseLeftButtonDown, FSubType.MouseLeftButtonDown, FName.MouseLeftButtonDown
        If (MoveAllowed = False) Then Exit Sub

        Try
            Dim Pos As Windows.Point = Mouse.GetPosition(Me)
            OffX = Pos.X
            OffY = Pos.Y
            Move = True
            RaiseEvent BodyMouseDown(Me, Nothing)

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Resetting Z to 0 undoes any BringToFront once the button is released or the cursor leaves
    ''' R1.
    ''' </summary>
    Public Sub MUp() Handles R1.MouseLeave, R1.MouseUp, Ftype.MouseUp, FOrder.MouseUp, FFreq.MouseUp, FSubType.MouseUp, FName.MouseUp
        If (MoveAllowed = False) Then Exit Sub
        Move = False
        Panel.SetZIndex(Me, 0)

        RaiseEvent BodyMouseUp(Me, Nothing)
    End Sub
    ''' <summary>
    ''' BodyMouseMove fires only during a drag, so the owner can place the block using OffX and
    ''' OffY.
    ''' </summary>
    Public Sub MMove() Handles R1.MouseMove, Ftype.MouseMove, FOrder.MouseMove, FFreq.MouseMove, FSubType.MouseMove, FName.MouseMove
        If (MoveAllowed = False) Then Exit Sub
        Try
            If Move = True Then
                RaiseEvent BodyMouseMove(Me, Nothing)

            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
