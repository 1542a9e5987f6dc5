' Main window that lets the user place named filters, wire them into chains and plot each chain's
' combined response. Filters come from the list box and button. Each is stored as parameters in
' FilterList, as a live transfer-function object in the shared ControlPoints dictionary, and as a
' node on SignalTracer1. Switching tabs asks the tracer for its chains and builds one sSignalPath
' per destination. That path multiplies its filters' functions and, when a matching CSV exists,
' folds a measured response in. Dragging a plotter point updates that filter and recalculates only
' the chains that use it.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TransferFunctions

Class MainWindow

    ''' <summary>
    ''' One destination's chain: Points holds ControlPoints keys, and Calc turns them into TF,
    ''' optionally corrected by a measured response read at construction.
    ''' </summary>
    Public Class sSignalPath
        Public Name As String
        Public Points As New List(Of String)

        Public Color As System.Windows.Media.Brush
        Public TF As TransferFunctions.TransferFunction


        Public FR_dB() As Double
        Public FR_F() As Double
        Public HasFR As Boolean
        ''' <summary>
        ''' Leaves HasFR False and both response arrays Nothing, so Calc skips the measured-response
        ''' step.
        ''' </summary>
        Public Sub New(ByVal x As Object)
        End Sub
        Public Sub New(ByVal FR_File As String)
            HasFR = False
            If System.IO.File.Exists(FR_File) = True Then
                ' Reads the file as CRLF-separated rows of "frequency,dB". Row 0 is skipped as a
                ' header, and each later row lands one slot lower in the arrays.
                Dim l() As String = Split(System.IO.File.ReadAllText(FR_File, System.Text.Encoding.Default), vbCrLf)
                ' One slot per row after the header; a file of 40 lines gives indices 0 to 38.
                ReDim FR_dB(UBound(l) - 1), FR_F(UBound(l) - 1)

                Dim l1() As String


                For i As Integer = 1 To UBound(l)
                    l1 = Split(l(i), ",")
                    ' Rows with fewer than two fields, such as a trailing empty line, leave their
                    ' slot at 0 Hz and 0 dB.
                    If UBound(l1) > 0 Then
                        FR_dB(i - 1) = CDbl(Trim(l1(1)))
                        FR_F(i - 1) = CDbl(Trim(l1(0)))
                    End If
                Next i
                ' Requires at least 32 data rows (upper bound 31) before the file counts as a
                ' response.
                If UBound(FR_dB) > 30 Then HasFR = True
            End If

        End Sub

        Public Sub Calc()
            Dim First As Boolean = True

            Dim TF As TransferFunctions.TransferFunction = Nothing
            ' Multiplies the filters' functions in Points order, starting from the first one's TF
            ' instead of an identity.
            For Each PointName As String In Points
                If First = True Then
                    TF = ControlPoints(PointName).TF
                Else
                    TF = TF * ControlPoints(PointName).TF
                End If
                First = False
            Next PointName

            If HasFR Then
                ' A chain of one filter holds that filter's own TF: correct a copy, so that a second
                ' Calc does not correct it twice.
                TF = New TransferFunctions.TransferFunction(Function(f As Double) 1.0) * TF
                Dim tFreq As Double = 0
                Dim tmpi As Long = 0
                Dim slope As Double = 0
                Dim tArray(UBound(FR_dB)) As Double
                Dim tPhase(UBound(FR_dB)) As Double
                For i As Integer = 0 To UBound(FR_dB)
                    tFreq = FR_F(i)
                    ' tmpi is not reset between rows, so the CSV frequencies must ascend. The cap
                    ' keeps tmpi + 1 at most MaxF.
                    Do Until (TF.Frequency(CInt(tmpi + 1)) >= tFreq Or tmpi >= TransferFunctions.TransferFunction.MaxF - 1)
                        tmpi += 1
                    Loop
                    ' Linear interpolation of the model's magnitude between the bracketing points,
                    ' plus the measured dB. For example, -3 dB at 100 Hz, -1 dB at 200 Hz and a
                    ' row of 150 Hz, +2 dB give slope 0.02 and 0.02·150 − 0.02·100 − 3 + 2 = 0 dB.
                    slope = (TF.Magnitude(CInt(tmpi + 1)) - TF.Magnitude(CInt(tmpi))) / (TF.Frequency(CInt(tmpi + 1)) - TF.Frequency(CInt(tmpi)))
                    tArray(i) = (slope * tFreq) - (slope * TF.Frequency(CInt(tmpi))) + TF.Magnitude(CInt(tmpi)) + FR_dB(i)
                    ' The model phase, interpolated the same way; the file carries no phase.
                    tPhase(i) = TF.Phase(CInt(tmpi)) + (TF.Phase(CInt(tmpi + 1)) - TF.Phase(CInt(tmpi))) * (tFreq - TF.Frequency(CInt(tmpi))) / (TF.Frequency(CInt(tmpi + 1)) - TF.Frequency(CInt(tmpi)))
                Next i
                ' From here the result is sampled on the CSV's frequency grid rather than the
                ' model's own.
                TF.Frequency = FR_F
                TF.Magnitude = tArray
                TF.Phase = tPhase
            End If


            Me.TF = TF
        End Sub
    End Class

    ''' <summary>
    ''' Shared so the nested sSignalPath.Calc can look filters up by name without a window
    ''' reference.
    ''' </summary>
    Private Shared ControlPoints As New Dictionary(Of String, TransferFunctions.BaseFunction)

    Private Signals As New Dictionary(Of String, sSignalPath)
    ''' <summary>
    ''' "Input" and "Output" match no case in GetBaseFunction, so they get a BlankFunction.
    ''' </summary>
    Private FunctionList() As String = {"Input", "HighPass", "LowPass", "HighShelf", "LowShelf", "PEQ", "Gain", "Output"}


    Public Class cFilterParams
        Public FilterName As String
        Public FilterType As String
        Public FilterFreq As Double
        Public FilterQ As Double
        Public FilterdB As Double
        Public FilterOrder As Double
        Public FilterX As Double
        Public FilterY As Double


        Public Sub New(ByVal xFilterName As String, Optional ByVal xFilterType As String = "", Optional ByVal xFilterFreq As Double = 1000, Optional ByVal xFilterQ As Double = 0.707, Optional ByVal xFilterdB As Double = 0, Optional ByVal xFilterOrder As Double = 0, Optional ByVal xFilterX As Double = 30, Optional ByVal xFilterY As Double = 30)
            FilterName = xFilterName
            FilterType = xFilterType
            FilterFreq = xFilterFreq
            FilterQ = xFilterQ
            FilterdB = xFilterdB
            FilterOrder = xFilterOrder
            FilterX = xFilterX
            FilterY = xFilterY

        End Sub

    End Class

    Private FilterList As New Dictionary(Of String, cFilterParams)



    ''' <summary>
    ''' Matches case-insensitively; any other name, including an empty one, falls through to
    ''' BlankFunction.
    ''' </summary>
    Public Function GetBaseFunction(ByVal FunctionName As String) As BaseFunction
        Dim tmpBf As BaseFunction
        Select Case LCase(FunctionName)
            Case "lowpass"
                tmpBf = New TransferFunctions.BaseFunctionsCollection.LowPassFunction
            Case "highpass"
                tmpBf = New TransferFunctions.BaseFunctionsCollection.HighPassFunction
            Case "highshelf"
                tmpBf = New TransferFunctions.BaseFunctionsCollection.HighShelfFunction
            Case "lowshelf"
                tmpBf = New TransferFunctions.BaseFunctionsCollection.LowShelfFunction
            Case "peq"
                tmpBf = New TransferFunctions.BaseFunctionsCollection.PEQFunction
            Case "gain"
                tmpBf = New TransferFunctions.BaseFunctionsCollection.GainFunction
            Case Else
                tmpBf = New TransferFunctions.BaseFunctionsCollection.BlankFunction
        End Select
        Return tmpBf
    End Function


    ''' <summary>
    ''' Recalculates every signal and rebuilds all layers, one per signal, named after it with
    ''' "_Layer".
    ''' </summary>
    Public Sub PlotterReload()
        AudioPlotter1.GraphType = AudioPlotter.AudioPlotter.GraphTypes.Response

        AudioPlotter1.Layers.Clear()
        For Each SignalName As String In Signals.Keys
            Signals(SignalName).Calc()
            AudioPlotter1.Layers.Add(New AudioPlotter.AudioPlotter.sGraphLayer(SignalName & "_Layer", Signals(SignalName).Color, Brushes.Red, Signals(SignalName).TF.Frequency, Signals(SignalName).TF.Magnitude, Signals(SignalName).TF.Phase))
        Next SignalName
        ' Any exception from drawing is swallowed, so a failed redraw leaves the window running.
        Try
            AudioPlotter1.Redraw()
        Catch ex As Exception

        End Try

    End Sub


    Public Sub AudioPlotter1_OnChange(ByVal Name As String, ByVal dB As Double, ByVal F As Double, ByVal Q As Double) Handles AudioPlotter1.OnChange

        ' Names that are not registered filters are ignored.
        If ControlPoints.ContainsKey(Name) = True Then
            ControlPoints(Name).Set(F, Q, dB, 0)
            AudioPlotter1.GraphType = AudioPlotter.AudioPlotter.GraphTypes.Response

            AudioPlotter1.Layers.Clear()
            For Each SignalName As String In Signals.Keys
                ' Only chains containing the moved point are recalculated, but layers for every
                ' chain are re-added because Layers was just cleared.
                If Signals(SignalName).Points.Contains(Name) Then Signals(SignalName).Calc()
                AudioPlotter1.Layers.Add(New AudioPlotter.AudioPlotter.sGraphLayer(SignalName & "_Layer", Signals(SignalName).Color, Brushes.Red, Signals(SignalName).TF.Frequency, Signals(SignalName).TF.Magnitude, Signals(SignalName).TF.Phase))
            Next SignalName
            Try
                AudioPlotter1.Redraw()
            Catch ex As Exception

            End Try

        End If

    End Sub

    Public Sub New()
        InitializeComponent()

    End Sub

    Public Sub AddFilter(ByVal FilterName As String, ByVal FilterType As String, ByVal FilterFreq As Double, ByVal FilterQ As Double, ByVal FilterdB As Double, ByVal FilterOrder As Double, ByVal FilterX As Double, ByVal FilterY As Double)
        ' A duplicate name is ignored silently; Button1_Click checks first to show a message.
        If FilterList.ContainsKey(FilterName) Then Exit Sub
        FilterList.Add(FilterName, New cFilterParams(FilterName, FilterType, FilterFreq, FilterQ, FilterdB, FilterOrder, FilterX, FilterY))
        ControlPoints.Add(FilterName, GetBaseFunction(FilterType))
        ControlPoints(FilterName).Set(FilterFreq, FilterQ, FilterdB, CInt(FilterOrder))
        ' The node shows Q rounded to three places and the frequency followed by "Hz".
        SignalTracer1.AddFilter(FilterX, FilterY, FilterName, FilterType, "Q: " & Math.Round(FilterQ, 3).ToString, "", FilterFreq.ToString & "Hz")

    End Sub

    ''' <summary>
    ''' Signals built from the deleted filter stay until the next UpdateGraph rebuilds them.
    ''' </summary>
    Public Sub HandleFilterDeletion(ByVal FilterName As String) Handles SignalTracer1.DeleteFilterEvent
        ControlPoints.Remove(FilterName)
        FilterList.Remove(FilterName)

    End Sub

    ''' <summary>
    ''' Runs on every tab change and discards all previous signal paths and plotter control points.
    ''' </summary>
    Private Sub UpdateGraph() Handles TabControl1.SelectionChanged
        AudioPlotter1.ControlPoints.Clear()

        Signals = New Dictionary(Of String, sSignalPath)

        Dim Chains As Dictionary(Of String, List(Of String)) = SignalTracer1.GetChains

        For Each SignalDest As String In Chains.Keys
            ' Looks for a measured response at the drive root, named after the chain's
            ' destination.
            Dim TempSigPath As New sSignalPath("C:\" & SignalDest & ".csv")
            TempSigPath.Name = SignalDest
            TempSigPath.Color = Brushes.Blue
            ' Copies the chain in reverse, so Points runs opposite to GetChains' order.
            For lx As Integer = Chains(SignalDest).Count - 1 To 0 Step -1
                TempSigPath.Points.Add(Chains(SignalDest)(lx))
            Next lx
            Signals.Add(SignalDest, TempSigPath)
            Signals(SignalDest).Calc()
        Next SignalDest


        For Each SigName As String In Signals.Keys
            For Each PointName As String In Signals(SigName).Points
                ' A filter shared by several chains is added once, as {dB, F, Q}.
                If AudioPlotter1.ControlPoints.ContainsKey(PointName) = False Then AudioPlotter1.ControlPoints.Add(PointName, {ControlPoints(PointName).dB, ControlPoints(PointName).F, ControlPoints(PointName).Q})
            Next PointName
        Next SigName

        AudioPlotter1.AddControlPoints() 'Add correct points

        ' Calc runs again here for every signal, so each chain is computed twice per tab change.
        PlotterReload()


    End Sub

    Private Sub Window1_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded
        ListBox1.ItemsSource = FunctionList
    End Sub

    Private Sub ListBox1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBox1.SelectionChanged

        Dim tText As String = CStr(ListBox1.SelectedItem)
        ' Suggests the first free numbered name; with "PEQ1" taken, "PEQ2". If 1 to 100 are all
        ' taken, the bare type name is kept.
        For i As Integer = 1 To 100
            If FilterList.ContainsKey(tText & i.ToString) = False Then
                tText = tText & i.ToString
                Exit For
            End If
        Next i
        TextBox2.Text = tText
    End Sub

    Private Sub Button1_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Button1.Click
        ' Checks here as well as in AddFilter, so that the user gets feedback instead of a silent
        ' no-op.
        If FilterList.ContainsKey(TextBox2.Text) Then
            MsgBox("Filter with the same name is already exists.")
            Exit Sub
        End If
        ' New filters start at 200 Hz, Q 0.707, 0 dB, order 0, placed at (30, 30).
        AddFilter(TextBox2.Text, CStr(ListBox1.SelectedItem), 200, 0.707, 0, 0, 30, 30)
    End Sub

    ''' <summary>
    ''' "Search:" acts as placeholder text, cleared on focus and restored when the box is left
    ''' empty.
    ''' </summary>
    Private Sub TextBox1_GotFocus(sender As Object, e As Windows.RoutedEventArgs) Handles TextBox1.GotFocus
        If TextBox1.Text = "Search:" Then TextBox1.Text = ""
    End Sub

    Private Sub TextBox1_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles TextBox1.LostFocus
        If TextBox1.Text = "" Then TextBox1.Text = "Search:"

    End Sub


End Class
