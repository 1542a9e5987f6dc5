Imports Xunit
Imports PribeNor

''' <summary>
''' Circuit models of TransferFunctions.vb and XO3_Functions.vb, sampled as
''' New TransferFunction(AddressOf ...).
''' </summary>
Public Class XO3_FunctionsTests

    Private Shared Function dB(ByVal Value As Complex) As Double
        Return 20 * Math.Log10(Complex.Abs(Value))
    End Function

    <Fact>
    Public Sub UnitsScaleTheValue()
        Assert.Equal(23700.0, Z(23.7, Rating.k).Real, 9)
        Assert.Equal(0.0, Z(23.7, Rating.k).Imag)
        Assert.Equal(1.0, RC(100, Rating.nF) / 0.0000001, 9)
        Assert.Equal(1.0, Z(1, Rating.pF).Real / 0.000000000001, 9)
        Assert.Equal(4.7, RC(4.7, Rating.None))
    End Sub

    <Fact>
    Public Sub CrossoverSectionsMeetAtTheirCorners()
        ' 23.7 kΩ and 19 nF: corner at 1 / (2·π·R·C), about 353 Hz.
        Dim LowPass As New TransferFunction(AddressOf fLR2_LP11)
        Assert.Equal(-6.0, LowPass.Magnitude(TransferFunctionsTests.At(353.4)), 1)
        Assert.Equal(0.0, LowPass.Magnitude(0), 1)

        fLR2_HP11_Set(1000, 0.707, 0)
        Dim HighPass As New TransferFunction(AddressOf fLR2_HP11)
        Assert.Equal(-6.0, HighPass.Magnitude(TransferFunctionsTests.At(1000)), 1)
        Assert.Equal(0.0, HighPass.Magnitude(TransferFunction.MaxF), 1)

        ' Gain 1.5 (about 3.5 dB) at low frequency, falling to 1 at high frequency.
        Dim Shelf As New TransferFunction(AddressOf fBS)
        Assert.Equal(3.5, Shelf.Magnitude(0), 1)
        Assert.Equal(0.0, Shelf.Magnitude(TransferFunction.MaxF), 1)
    End Sub

    <Fact>
    Public Sub AllPassAndNotchesReachTheirDepth()
        Dim AllPass1 As New TransferFunction(AddressOf fAllPass1)
        Assert.All(AllPass1.Magnitude, Sub(Magnitude) Assert.Equal(0.0, Magnitude, 9))
        ' 2·π·f·R·C = 1 with 2.37 kΩ and 27 nF.
        Dim Quarter As Complex = fAllPass1(1 / (2 * Math.PI * 2370 * 0.000000027))
        Assert.Equal(90.0, Math.Atan2(Quarter.Imag, Quarter.Real) * 180 / Math.PI, 6)

        ' Both branches, cut and boost, give their dB at Fo and 0 dB far from it.
        Assert.Equal(-6.0, dB(xProgram_Notch(1000, 1000, -6, 1)), 9)
        Assert.Equal(6.0, dB(xProgram_Notch(1000, 1000, 6, 1)), 9)
        Assert.Equal(0.0, dB(xProgram_Notch(20, 1000, -6, 1)), 1)

        ' Program_Notch's two fixed sections cut deep near 100 Hz and 1 kHz.
        N0_Notch_Set(1000, -6, 1)
        Dim Notch As New TransferFunction(AddressOf N0_Notch)
        Assert.InRange(Notch.Magnitude(TransferFunctionsTests.At(100)), -200.0, -40.0)
        Assert.InRange(Notch.Magnitude(TransferFunctionsTests.At(1000)), -200.0, -40.0)
        Assert.Equal(0.0, Notch.Magnitude(TransferFunctionsTests.At(20000)), 1)
    End Sub

End Class
