Imports Xunit
Imports PribeNor

''' <summary>
''' Filter sections as MainWindow uses them: the classes that GetBaseFunction creates, then Set,
''' and chains multiplied as sSignalPath.Calc does.
''' </summary>
Public Class TransferFunctionsTests

    ''' <summary>
    ''' Index of the grid point nearest to f, since Frequency(i) = e^(i / 200 + 3).
    ''' </summary>
    Friend Shared Function At(ByVal f As Double) As Integer
        ' Inverts Frequency(i) = e^(i / 200 + 3), so i = 200 * (ln f - 3). For 1000 Hz, ln 1000 is
        ' about 6.908, which gives 200 * 3.908 = 781.6 and rounds to index 782.
        Return CInt(Math.Round(200 * (Math.Log(f) - 3)))
    End Function

    ''' <summary>
    ''' The fourth argument to Set is always 0 in these tests, and the section is read back from TF
    ''' only after Set has filled it.
    ''' </summary>
    Private Shared Function Section(ByVal Filter As BaseFunction, ByVal F As Double, ByVal Q As Double, ByVal dB As Double) As TransferFunction
        Filter.Set(F, Q, dB, 0)
        Return Filter.TF
    End Function

    <Fact>
    Public Sub EachSectionShapesItsResponse()
        Dim PEQ = Section(New BaseFunctionsCollection.PEQFunction, 1000, 1, 6)
        Assert.Equal(6.0, PEQ.Magnitude(At(1000)), 1)
        ' Index 0 is the lowest grid point, e^3 or about 20.1 Hz, so this checks the low end of
        ' the sweep rather than 0 Hz.
        Assert.Equal(0.0, PEQ.Magnitude(0), 1)
        Assert.Equal(0.0, PEQ.Magnitude(At(20000)), 1)

        Dim LowPass = Section(New BaseFunctionsCollection.LowPassFunction, 1000, 0.707, 0)
        ' With Q 0.707 both pass sections are expected to be 3 dB down at their set frequency and
        ' flat in the passband.
        Assert.Equal(-3.0, LowPass.Magnitude(At(1000)), 1)
        Assert.Equal(0.0, LowPass.Magnitude(0), 1)
        Dim HighPass = Section(New BaseFunctionsCollection.HighPassFunction, 1000, 0.707, 0)
        Assert.Equal(-3.0, HighPass.Magnitude(At(1000)), 1)
        Assert.Equal(0.0, HighPass.Magnitude(At(20000)), 1)

        Dim LowShelf = Section(New BaseFunctionsCollection.LowShelfFunction, 1000, 0.707, 6)
        Assert.Equal(6.0, LowShelf.Magnitude(0), 1)
        Assert.Equal(0.0, LowShelf.Magnitude(At(20000)), 1)
        Dim HighShelf = Section(New BaseFunctionsCollection.HighShelfFunction, 1000, 0.707, 6)
        Assert.Equal(0.0, HighShelf.Magnitude(0), 1)
        Assert.Equal(6.0, HighShelf.Magnitude(At(20000)), 1)

        Dim Gain = Section(New BaseFunctionsCollection.GainFunction, 1000, 0.707, -6)
        ' Assert.All checks every grid point, so the gain section has to be flat to nine decimal
        ' places across the whole sweep.
        Assert.All(Gain.Magnitude, Sub(dB) Assert.Equal(-6.0, dB, 9))
        ' Input and Output blocks: flat, so a chain through them shows its filters alone.
        Dim Blank = Section(New BaseFunctionsCollection.BlankFunction, 200, 0.707, 0)
        Assert.All(Blank.Magnitude, Sub(dB) Assert.Equal(0.0, dB, 9))
        Assert.All(Blank.Phase, Sub(Degrees) Assert.Equal(0.0, Degrees, 9))
    End Sub

    <Fact>
    Public Sub AnalogResponseFollowsTheSweepLikeTheDigitalOne()
        For Each Filter As BaseFunction In {New BaseFunctionsCollection.LowPassFunction, New BaseFunctionsCollection.HighPassFunction,
                New BaseFunctionsCollection.PEQFunction, New BaseFunctionsCollection.LowShelfFunction,
                New BaseFunctionsCollection.HighShelfFunction, New BaseFunctionsCollection.GainFunction}
            Filter.Set(1000, 0.707, 6, 0)
            For Each f As Double In {100.0, 1000.0, 2000.0}
                ' A precision of 0 rounds both dB values to whole numbers, so the two models need
                ' only agree to the nearest dB at these three frequencies.
                Assert.Equal(20 * Math.Log10(Complex.Abs(Filter.DigiFunction(f))), 20 * Math.Log10(Complex.Abs(Filter.AnalogFunction(f))), 0)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ChainAddsTheMagnitudesAndPhasesOfItsSections()
        Dim Blank = Section(New BaseFunctionsCollection.BlankFunction, 200, 0.707, 0)
        Dim PEQ = Section(New BaseFunctionsCollection.PEQFunction, 1000, 1, 6)
        Dim LowPass = Section(New BaseFunctionsCollection.LowPassFunction, 5000, 0.707, 0)

        ' The loop below checks that multiplying sections adds their dB magnitudes and their
        ' phases at every index.
        Dim Chain = Blank * PEQ * LowPass

        For i As Integer = 0 To TransferFunction.MaxF
            Assert.Equal(Blank.Magnitude(i) + PEQ.Magnitude(i) + LowPass.Magnitude(i), Chain.Magnitude(i), 9)
            Assert.Equal(Blank.Phase(i) + PEQ.Phase(i) + LowPass.Phase(i), Chain.Phase(i), 9)
        Next
    End Sub

    <Fact>
    Public Sub SetAgainReplacesTheResponse()
        ' A dragged control point sets its section anew (AudioPlotter1_OnChange).
        Dim PEQ As New BaseFunctionsCollection.PEQFunction
        PEQ.Set(1000, 1, 6, 0)

        PEQ.Set(4000, 2, -6, 0)

        Assert.Equal(-6.0, PEQ.TF.Magnitude(At(4000)), 1)
        ' After the second Set, the earlier 6 dB boost at 1 kHz must be gone once rounded to a
        ' whole dB.
        Assert.Equal(0.0, PEQ.TF.Magnitude(At(1000)), 0)
        ' UpdateGraph draws the control point from these.
        Assert.Equal({4000.0, 2.0, -6.0}, {PEQ.F, PEQ.Q, PEQ.dB})
    End Sub

    <Fact>
    Public Sub GridIsLogSpacedAndPhaseStaysContinuous()
        Dim LowPass As New BaseFunctionsCollection.LowPassFunction
        LowPass.Set(1000, 0.707, 0, 0)

        ' Indices run from 0 to MaxF inclusive. Because the last point is e^10, i / 200 + 3 = 10
        ' there, which puts MaxF at 1400.
        Assert.Equal(TransferFunction.MaxF + 1, LowPass.TF.Frequency.Length)
        Assert.Equal(Math.Exp(3), LowPass.TF.Frequency(0), 9)
        Assert.Equal(Math.Exp(10), LowPass.TF.Frequency(TransferFunction.MaxF), 9)

        ' Two low-pass sections turn through 360 degrees, past the point where Atan2 wraps.
        Dim Sampled As New TransferFunction(Function(f) LowPass.DigiFunction(f) * LowPass.DigiFunction(f))
        ' Sampled takes its phase from the product evaluated at each frequency, while Cascade is
        ' built by multiplying the two sampled responses. The loop requires both to give the same
        ' phase.
        Dim Cascade = LowPass.TF * LowPass.TF
        For i As Integer = 1 To TransferFunction.MaxF
            ' A step of more than 5 degrees between neighbouring points would mean the phase
            ' wrapped by 360 degrees.
            Assert.InRange(Sampled.Phase(i) - Sampled.Phase(i - 1), -5.0, 5.0)
            Assert.Equal(Cascade.Phase(i), Sampled.Phase(i), 6)
        Next
        ' The last point should sit close to -360 degrees, well past the point where Atan2 wraps.
        Assert.InRange(Sampled.Phase(TransferFunction.MaxF), -361.0, -300.0)
    End Sub

End Class
