' Binds component values to the response formulas of TransferFunctions, giving Double-to-Complex
' functions of frequency that TransferFunction can sample. N0_Notch and fLR2_HP11 read module
' fields that N0_Notch_Set and fLR2_HP11_Set write, so the setters must run first; the other
' functions build their values on each call.
Imports PribeNor

Public Module XO3_Functions


    Public R30N, C30N, R31N, R32N, C31N, C32N, C33N As Complex

    Function N0_Notch(ByVal F As Double) As Complex
        N0_Notch = Program_Notch(F, N0_f, N0_dB, N0_Q)
    End Function

    Sub N0_Notch_Set(ByVal F As Double, ByVal dB As Double, ByVal Q As Double)
        N0_dB = dB : N0_Q = Q : N0_f = F
    End Sub


    Public N0_dB, N0_Q, N0_f As Double


    ''' <summary>
    ''' Sets equal resistors for fixed 100 nF capacitors so the corner sits at F: Rh = 1/(2πF·C),
    ''' e.g. F = 1000 gives about 1592 Ω. Arguments come as F, Q, dB, unlike N0_Notch_Set's F, dB,
    ''' Q.
    ''' </summary>
    Sub fLR2_HP11_Set(ByVal F As Double, ByVal Q As Double, ByVal dB As Double)
        Dim C As Double
        C = RC(100, Rating.nF)

        Dim Rh As Double
        Rh = 1 / (2 * Math.PI * F * C)

        R10 = Z(Rh, Rating.None)
        R11 = Z(Rh, Rating.None)
        C10 = Z(C, Rating.None)
        C11 = Z(C, Rating.None)


    End Sub

    Function fLR2_HP11(ByVal f As Double) As Complex
        Return LR2HP(f, C10, C11, R10, R11)
    End Function

    Function fLR2_LP11(ByVal f As Double) As Complex
        Dim R10, R11, C10, C11 As Complex
        R10 = Z(23.7, Rating.k)
        R11 = Z(23.7, Rating.k)
        C10 = Z(19, Rating.nF)
        C11 = Z(19, Rating.nF)
        Return LR2LP(f, C10, C11, R10, R11)
    End Function

    Public R10, R11, C10, C11 As Complex

    Function fBS(ByVal f As Double) As Complex
        Dim R1, R2, C As Complex


        R1 = Z(5.11, Rating.k)
        R2 = Z(10.22, Rating.k)
        C = Z(0.1, Rating.uF)
        ' R2 (10.22 kΩ) fills BS's R1 parameter and R1 (5.11 kΩ) its R2, so low-frequency gain is
        ' 1 + 5.11/10.22 = 1.5, about 3.5 dB.
        Return BS(f, C, R2, R1)
    End Function

    Function fNotch_Main(ByVal f As Double) As Complex
        Dim R0, R1, R2, C0, C1, R33 As Complex

        R0 = Z(5.11, Rating.k)
        R1 = Z(1, Rating.k)
        C0 = Z(12, Rating.nF)
        C1 = Z(33, Rating.nF)
        R2 = Z(144, Rating.k)
        R33 = Z(511, Rating.None)

        Return NOTCH(f, R0, R1, C0, C1, R2, R33)
    End Function

    Function fAllPass1(ByVal f As Double) As Complex
        Dim R3, C3 As Complex
        R3 = Z(2.37, Rating.k)
        C3 = Z(27, Rating.nF)

        Return AllPass(f, R3, C3)
    End Function

    Function fGain0(ByVal f As Double) As Complex
        Return GAIN(f, 1)
    End Function
End Module
