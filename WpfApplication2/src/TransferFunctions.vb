' Models filter frequency responses as complex gains. Module functions evaluate analog circuit
' formulas from component impedances, with Z and RC scaling values by their Rating unit, or
' evaluate biquad coefficient sets at a fixed 44100 Hz rate. BaseFunction subclasses derive biquad
' coefficients from F, Q and dB; [Set] runs the subclass's CalcBiquads, normalises the result and
' hands DigiFunction to TransferFunction. TransferFunction samples any Double-to-Complex function
' on one logarithmic grid into magnitude, unwrapped phase and group-delay arrays. Its * operator
' multiplies two samplings point by point to cascade stages.
Imports PribeNor

Public Module TransferFunctions
    ''' <summary>
    ''' Converts a value in the unit named by RatingValue to base units and returns it as a purely
    ''' real impedance, so component values can enter the Complex formulas below; e.g. Z(5.11,
    ''' Rating.k) gives 5110 + 0j. A Rating outside the six cases leaves Multiplier at 0, so the
    ''' result is 0.
    ''' </summary>
    Function Z(ByVal Value As Double, ByVal RatingValue As Rating) As Complex
        'один из множителей совйств
        Dim Multiplier As Double 'множитель

        Select Case RatingValue 'используется множитель свойств
            Case Rating.k
                Multiplier = 1000
            Case Rating.M
                Multiplier = 1000 * 1000
            Case Rating.nF
                Multiplier = 1 / (1000 * 1000 * 1000)
            Case Rating.None
                Multiplier = 1
            Case Rating.pF
                ' The 1000.0 makes the product Double; four Integer factors of 1000 would exceed
                ' the Integer range, while three (1e9) still fit, so the nF line can stay
                ' integral.
                Multiplier = 1 / (1000.0 * 1000 * 1000 * 1000)
            Case Rating.uF
                Multiplier = 1 / (1000 * 1000)
        End Select

        Z = New Complex(Value * Multiplier, 0)
    End Function

    ''' <summary>
    ''' Same unit scaling as Z, returned as a plain Double for arithmetic such as the resistor
    ''' calculation in fLR2_HP11_Set.
    ''' </summary>
    Function RC(ByVal Value As Double, ByVal RatingValue As Rating) As Double
        'один из множителей совйств
        Dim Multiplier As Double 'множитель

        Select Case RatingValue 'используется множитель свойств
            Case Rating.k
                Multiplier = 1000
            Case Rating.M
                Multiplier = 1000 * 1000
            Case Rating.nF
                Multiplier = 1 / (1000 * 1000 * 1000)
            Case Rating.None
                Multiplier = 1
            Case Rating.pF
                Multiplier = 1 / (1000.0 * 1000 * 1000 * 1000)
            Case Rating.uF
                Multiplier = 1 / (1000 * 1000)
        End Select

        RC = Value * Multiplier
    End Function

    ''' <summary>
    ''' f does not enter the result: the value is Multiplier + 0j at every frequency.
    ''' </summary>
    Function GAIN(ByVal f As Double, ByVal Multiplier As Double) As Complex
        GAIN = New Complex(Multiplier, 0)
    End Function


    ''' <summary>
    ''' First-order all-pass: numerator and denominator have equal magnitude, so |H| = 1 everywhere
    ''' while the phase runs from 180° at f = 0 (H = -1) through 90° at f = 1/(2πRC) (H = j) towards
    ''' 0°. With fAllPass1's 2.37 kΩ and 27 nF, RC ≈ 64 µs and the 90° point is near 2487 Hz.
    ''' </summary>
    Function AllPass(ByVal f As Double, ByVal R As Complex, ByVal C As Complex) As Complex
        Dim jω As Complex
        jω = New Complex(0, 2 * Math.PI * f)


        AllPass = (jω * R * C - 1) / (jω * R * C + 1)

    End Function

    ''' <summary>
    ''' Treated as a divider: Rin in series with the leg ROUT + Cin + Ratio·(Cout + Rm), output
    ''' across that leg, so H = leg / (Rin + leg); Cin and Cout are capacitor impedances 1/(jωC).
    ''' </summary>
    Function xNOTCH(ByVal f As Double, ByVal R0 As Complex, ByVal R1 As Complex, ByVal C0 As Complex, ByVal C1 As Complex, ByVal R2 As Complex, ByVal R3 As Complex) As Complex
        Dim jω As Complex

        Dim Rin As Complex, ROUT As Complex
        Dim Cin As Complex, Cout As Complex, Rm As Complex, Ratio As Complex

        jω = New Complex(0, 2 * Math.PI * f)

        Rin = R0
        ROUT = R1

        Cin = 1 / (jω * C0)
        Cout = 1 / (jω * C1)

        Rm = R2

        ' Equals jωC1·R3 / (1 + jωC1·R3): near 0 at low frequency, which removes the Cout and Rm
        ' terms, and near 1 at high frequency.
        Ratio = 1 - 1 / (R3 / Cout + 1)

        xNOTCH = (ROUT + Cin + Ratio * Cout + Ratio * Rm) / (Rin + ROUT + Cin + Ratio * Cout + Ratio * Rm)
    End Function


    ''' <summary>
    ''' Combines R0 and R1 with the two capacitor impedances as 1 + R0 / (1 + 1/(jωC0) + R1·(1 +
    ''' jωC1)), since 1/CLoop equals jωC1; as f → 0 the 1/(jωC0) term grows without bound and H
    ''' tends to 1.
    ''' </summary>
    Function NOTCH(ByVal f As Double, ByVal R0 As Complex, ByVal C0 As Complex, ByVal R1 As Complex, ByVal R2 As Complex, ByVal C1 As Complex, ByVal R33 As Complex) As Complex
        Dim jω As Complex
        jω = New Complex(0, 2 * Math.PI * f)

        Dim Rin As Complex, ClosedC0 As Complex, OpenR1 As Complex, Rm As Complex, CLoop As Complex

        Rin = R0
        ClosedC0 = 1 / (jω * C0)
        OpenR1 = R1
        Rm = R2
        CLoop = 1 / (jω * C1)

        NOTCH = 1 + (Rin / (1 + ClosedC0 + OpenR1 * (1 + 1 / CLoop)))
    End Function

    ''' <summary>
    ''' Analog second-order peak or cut centred on Fo. At s = jωo the s² and ωo² terms cancel,
    ''' leaving the ratio of the middle terms, which is A in both branches, so the gain at Fo is
    ''' 10^(dB/20). Example: dB = -6 gives A ≈ 0.501, a 6 dB dip at Fo; dB = 0 gives H = 1
    ''' everywhere.
    ''' </summary>
    Function xProgram_Notch(ByVal F As Double, ByVal Fo As Double, ByVal dB As Double, ByVal Q As Double) As Complex 'Program_Notch(Freq,Fnotch, DB, Q)
        Dim jω As Complex
        Dim ωo As Double

        Dim A As Double

        jω = New Complex(0, 2 * Math.PI * F)
        ωo = 2 * Math.PI * Fo

        A = 10.0 ^ (dB / 20.0)

        If dB < 0 Then
            xProgram_Notch = (jω * jω + ωo / Q * jω + ωo * ωo) / (jω * jω + ωo / (Q * A) * jω + ωo * ωo)
        Else
            xProgram_Notch = (jω * jω + ωo * A / Q * jω + ωo * ωo) / (jω * jω + ωo / Q * jω + ωo * ωo)
        End If
    End Function

    ''' <summary>
    ''' Evaluates a biquad at a fixed 44100 Hz rate with angles in degrees: sin(90° + w0) = cos w0
    ''' and cos(90° - w0) = sin w0, so c1 = e^(+jω) and c2 = e^(+j2ω). The leading 1.0 in the
    ''' denominator assumes coefficients already divided by a0.
    ''' </summary>
    Function Program_Biquad(ByVal F As Double, ByVal b0 As Double, ByVal b1 As Double, ByVal b2 As Double, ByVal a1 As Double, ByVal a2 As Double) As Complex
        Dim FS As Double = 44100.0

        Dim w0 As Double = (360 * (F / FS)) 'циферблат = (360 * частота / Frequency.FS)
        Dim sin1, cos1, sin2, cos2 As Double
        sin1 = Math.Sin((90 + w0) * Math.PI / 180.0)
        cos1 = Math.Cos((90 - w0) * Math.PI / 180.0)
        sin2 = Math.Sin((90 + w0 * 2) * Math.PI / 180.0)
        cos2 = Math.Cos((90 - w0 * 2) * Math.PI / 180.0)

        Dim c0 As Double
        Dim c1, c2 As Complex
        c0 = 1.0
        ' For F = 11025, w0 = 90°, c1 = j and c2 = -1. DigiFunction uses the conjugates; with real
        ' coefficients the magnitude matches and the phase has the opposite sign.
        c1 = New Complex(sin1, cos1)
        c2 = New Complex(sin2, cos2)


        Program_Biquad = (b0 * c0 + b1 * c1 + b2 * c2) / (1.0 + a1 * c1 + a2 * c2)

    End Function


    ''' <summary>
    ''' The result is the product of two biquad evaluations with fixed coefficient sets, so the
    ''' sections' dB magnitudes and phases add; in each set b0 equals b2 and b1 equals a1.
    ''' </summary>
    Function Program_Notch(ByVal F As Double, ByVal Fo As Double, ByVal dB As Double, ByVal Q As Double) As Complex
        Dim b0 As Double = 0, b1 As Double = 0, b2 As Double = 0, a1 As Double = 0, a2 As Double = 0

        b0 = 0.9899310706004608
        b1 = -1.9796613985176745
        b2 = 0.9899310706004608
        a1 = -1.9796613985176745
        a2 = 0.9798621412009217
        Dim FirstSection As Complex = Program_Biquad(F, b0, b1, b2, a1, a2)

        'Программный нотч
        b0 = 0.9079572476659492
        b1 = -1.797533311852618
        b2 = 0.9079572476659492
        a1 = -1.797533311852618
        a2 = 0.8159144953318986
        Program_Notch = FirstSection * Program_Biquad(F, b0, b1, b2, a1, a2)


        'Программный нотч очень сильный, так что собираем по кускам
        Return Program_Notch
    End Function

    ''' <summary>
    ''' Form 1 + Yc/R1 with Yc = R2 in parallel with 1/(jωC1): as f → 0, Yc → R2 and H → 1 + R2/R1;
    ''' at high frequency Yc → 0 and H → 1, a low-frequency shelf boost.
    ''' </summary>
    Function BS(ByVal f As Double, ByVal C1 As Complex, ByVal R1 As Complex, ByVal R2 As Complex) As Complex
        Dim jω As Complex
        jω = New Complex(0, 2 * Math.PI * f)
        Dim Z1 As Complex, Yc As Complex

        'при четных порядках НЧ
        Z1 = 1 / (jω * C1)
        Yc = R2 * Z1 / (R2 + Z1)

        BS = 1 + Yc / R1
    End Function

    ''' <summary>
    ''' When Z3 and Z4 are large against Z1 and Z2 the ratio tends to 1, and when they are small it
    ''' tends to 0; capacitors in Z3, Z4 (LR2LP) give a low-pass, in Z1, Z2 (LR2HP) a high-pass.
    ''' </summary>
    Function SK(ByVal Z1 As Complex, ByVal Z2 As Complex, ByVal Z3 As Complex, ByVal Z4 As Complex) As Complex
        SK = Z3 * Z4 / ((Z1 * Z2) + (Z4 * (Z1 + Z2)) + (Z3 * Z4))
    End Function

    ''' <summary>
    ''' With equal R and equal C this reduces to (sRC)²/(1 + sRC)², s = jω: at ω = 1/(RC) that is
    ''' -1/(2j), magnitude 0.5, about -6 dB.
    ''' </summary>
    Function LR2HP(ByVal f As Double, ByVal C1 As Complex, ByVal C2 As Complex, ByVal R1 As Complex, ByVal R2 As Complex) As Complex
        Dim jω As Complex
        jω = New Complex(0, 2 * Math.PI * f)
        Dim Za As Complex, Zb As Complex, Z1 As Complex, Z2 As Complex
        ' R2 goes into SK's Z3 position and R1 into Z4, with the capacitor impedances Za, Zb in
        ' Z1, Z2.
        Z1 = R2 : Z2 = R1
        Za = 1 / (jω * C1)
        Zb = 1 / (jω * C2)
        LR2HP = SK(Za, Zb, Z1, Z2)
    End Function

    ''' <summary>
    ''' Resistors fill SK's Z1, Z2 and capacitor impedances Z3, Z4; with equal values H = 1/(1 +
    ''' sRC)², which is 1 at DC and 0.5 (-6 dB) at ω = 1/(RC).
    ''' </summary>
    Function LR2LP(ByVal f As Double, ByVal C1 As Complex, ByVal C2 As Complex, ByVal R1 As Complex, ByVal R2 As Complex) As Complex
        Dim jω As Complex
        jω = New Complex(0, 2 * Math.PI * f)
        Dim Z1 As Complex, Z2 As Complex, Za As Complex, Zb As Complex
        Z1 = R1 : Z2 = R2
        Za = 1 / (jω * C1)
        Zb = 1 / (jω * C2)
        LR2LP = SK(Z1, Z2, Za, Zb)

    End Function

    Partial Class BaseFunction
        ''' <summary>
        ''' Read only while [Set] runs, so a new rate takes effect on the next [Set].
        ''' </summary>
        Public Fs As Long = 44100
        Public DrawBiquad As Boolean
        Public F, Q, dB As Double
        Public Order As Integer
        ''' <summary>
        ''' After [Set], b0..b2, a1 and a2 hold a0-normalised values, while a0 keeps its raw value.
        ''' </summary>
        Public b0, b1, b2 As Double
        Public a0, a1, a2 As Double
        ''' <summary>
        ''' Built at the end of [Set]; Nothing until [Set] has run.
        ''' </summary>
        Public TF As TransferFunction
        Public w0 As Double
        ''' <summary>
        ''' Stores defaults only; coefficients stay 0 and TF is not built until [Set] is called.
        ''' </summary>
        Sub New()
            F = 1000 : Q = 0.707 : dB = 0 : Order = 1
        End Sub
        Sub New(ByVal sF As Double, ByVal sQ As Double, ByVal sdB As Double, ByVal sOrder As Integer)
            [Set](sF, sQ, sdB, sOrder)
        End Sub
        ''' <summary>
        ''' Stores the parameters, recalculates the coefficients starting from the pass-through
        ''' section (b0 = a0 = 1, the rest 0), divides them by a0 for DigiFunction and samples the
        ''' response into TF.
        ''' </summary>
        Sub [Set](ByVal F As Double, ByVal Q As Double, ByVal dB As Double, ByVal Order As Integer)
            ' Me. is needed because the parameters share the fields' names.
            Me.F = F : Me.Q = Q : Me.dB = dB : Me.Order = Order
            ' The reset before CalcBiquads means an override that assigns only some coefficients
            ' (Dummy leaves a0 alone, BlankFunction assigns none) still gets a0 = 1 and no
            ' leftovers from an earlier call.
            b0 = 1.0 : b1 = 0.0 : b2 = 0.0
            a0 = 1.0 : a1 = 0.0 : a2 = 0.0
            CalcBiquads()
            b0 /= a0 : b1 /= a0 : b2 /= a0
            a1 /= a0 : a2 /= a0
            ' The TransferFunction constructor samples DigiFunction at once, so the coefficients
            ' must be final before this line.
            TF = New TransferFunction(AddressOf DigiFunction)
        End Sub
        ''' <summary>
        ''' Same degree-based construction as Program_Biquad with imaginary parts negated, so c1 =
        ''' z⁻¹ = e^(-jω) and c2 = z⁻², ω = 2π·FreqSweep/Fs. At FreqSweep = 0 both are 1 and H = (b0
        ''' + b1 + b2)/(1 + a1 + a2); at 11025 Hz, c1 = -j and c2 = -1.
        ''' </summary>
        Function DigiFunction(ByVal FreqSweep As Double) As Complex
            ' This local w0, in degrees, hides the field of the same name.
            Dim w0 As Double = (360 * (FreqSweep / Fs))
            Dim sin1, cos1, sin2, cos2 As Double
            sin1 = Math.Sin((90 + w0) * Math.PI / 180.0)
            cos1 = Math.Cos((90 - w0) * Math.PI / 180.0)
            sin2 = Math.Sin((90 + w0 * 2) * Math.PI / 180.0)
            cos2 = Math.Cos((90 - w0 * 2) * Math.PI / 180.0)

            Dim c0 As Double
            Dim c1, c2 As Complex
            c0 = 1.0
            c1 = New Complex(sin1, -cos1)
            c2 = New Complex(sin2, -cos2)
            DigiFunction = (b0 * c0 + b1 * c1 + b2 * c2) / (1.0 + a1 * c1 + a2 * c2)
        End Function
        ''' <summary>
        ''' Leaves the pass-through coefficients from [Set], giving H = 1 at every frequency.
        ''' </summary>
        Overridable Sub CalcBiquads()
        End Sub
        ''' <summary>
        ''' Overrides evaluate an analog prototype with s = j·FreqSweep/F; [Set] does not call it.
        ''' </summary>
        Overridable Function AnalogFunction(ByVal FreqSweep As Double) As Complex
        End Function
    End Class

    Class BaseFunctionsCollection

        Class GainFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' Only b0 is set, to the linear gain 10^(dB/20), so the digital response is that
            ''' constant; dB = 6 gives b0 ≈ 1.995.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                Dim alpha, w0 As Double
                w0 = (2.0 * Math.PI * F / Fs)
                alpha = Math.Sin(w0) / (2.0 * Q)
                b0 = 1.0 * (10 ^ (dB / 20.0))
                b1 = 0.0
                b2 = 0.0
                a0 = 1.0
                a1 = 0.0
                a2 = 0.0
            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                AnalogFunction = 10 ^ (dB / 20.0)
            End Function
        End Class

        Class LowPassFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' At z = 1 the sum b0 + b1 + b2 = 2(1 - cos w0) equals a0 + a1 + a2, so DC gain is 1;
            ''' at z = -1, b0 - b1 + b2 = 0. F = 1000 at 44100 Hz gives w0 ≈ 0.1425 rad.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                Dim alpha, w0 As Double
                w0 = (2.0 * Math.PI * F / Fs)
                alpha = Math.Sin(w0) / (2.0 * Q)
                b0 = (1.0 - Math.Cos(w0)) / 2.0
                b1 = 1.0 - Math.Cos(w0)
                b2 = (1.0 - Math.Cos(w0)) / 2.0
                a0 = 1.0 + alpha
                a1 = -2.0 * Math.Cos(w0)
                a2 = 1.0 - alpha
            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                Dim jω As Complex
                ' The sweep frequency normalised to the corner, so jω = j at FreqSweep = F.
                jω = New Complex(0, FreqSweep / F)

                ' At FreqSweep = F, jω = j and H = 1/(j/Q) = -jQ, so |H| = Q, about -3 dB for the
                ' default 0.707.
                AnalogFunction = 1.0 / (jω * jω + jω / Q + 1.0)
            End Function
        End Class

        Class HighPassFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' Mirror of the low-pass: b0 + b1 + b2 = 0 gives zero gain at DC, and b0 - b1 + b2 =
            ''' 2(1 + cos w0) = a0 - a1 + a2 gives unity at Nyquist.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                Dim alpha, w0 As Double
                w0 = (2.0 * Math.PI * F / Fs)
                alpha = Math.Sin(w0) / (2.0 * Q)
                b0 = (1.0 + Math.Cos(w0)) / 2.0
                b1 = -(1.0 + Math.Cos(w0))
                b2 = (1.0 + Math.Cos(w0)) / 2.0
                a0 = 1.0 + alpha
                a1 = -2.0 * Math.Cos(w0)
                a2 = 1.0 - alpha
            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                Dim jω As Complex
                jω = New Complex(0, FreqSweep / F)

                ' At FreqSweep = F this is -1/(j/Q) = jQ, again of magnitude Q.
                AnalogFunction = (jω * jω) / (jω * jω + jω / Q + 1.0)
            End Function
        End Class

        Class PEQFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' A = 10^(dB/40) is the square root of the linear gain. At ω = w0 only the alpha terms
            ''' survive, giving A² = 10^(dB/20) at F; e.g. dB = 6 gives A ≈ 1.41 and +6 dB there,
            ''' and dB = 0 makes numerator and denominator identical.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                Dim alpha, A, w0 As Double
                w0 = (2.0 * Math.PI * F / Fs)
                alpha = Math.Sin(w0) / (2.0 * Q)
                A = 10 ^ (dB / 40.0)
                b0 = 1.0 + alpha * A
                b1 = -2.0 * Math.Cos(w0)
                b2 = 1.0 - alpha * A
                a0 = 1.0 + alpha / A
                a1 = -2.0 * Math.Cos(w0)
                a2 = 1.0 - alpha / A
            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                Dim jω As Complex
                Dim A As Double
                jω = New Complex(0, FreqSweep / F)
                A = 10 ^ (dB / 40.0)

                ' At jω = j the s² and 1 terms cancel, leaving (A/Q)/(1/(AQ)) = A², the digital
                ' centre gain.
                AnalogFunction = (jω * jω + jω * (A / Q) + 1.0) / (jω * jω + jω / (A * Q) + 1.0)
            End Function
        End Class

        Class LowShelfFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' A = sqrt(10^(dB/20)) equals the 10^(dB/40) in AnalogFunction. Coefficient sums at z
            ''' = 1 give 4A²(1 - cos w0) over 4(1 - cos w0), so DC gain is A² = 10^(dB/20); at z =
            ''' -1 the gain is 1.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                Dim A, alpha, w0 As Double
                w0 = (2.0 * Math.PI * F / Fs)
                alpha = Math.Sin(w0) / (2.0 * Q)
                A = Math.Sqrt(10 ^ (dB / 20.0))
                b0 = A * ((A + 1.0) - (A - 1.0) * (Math.Cos(w0)) + 2.0 * (Math.Sqrt(A)) * alpha)
                b1 = 2.0 * A * ((A - 1.0) - (A + 1.0) * (Math.Cos(w0)))
                b2 = A * ((A + 1.0) - (A - 1.0) * (Math.Cos(w0)) - 2.0 * (Math.Sqrt(A)) * alpha)
                a0 = (A + 1.0) + (A - 1.0) * Math.Cos(w0) + 2.0 * Math.Sqrt(A) * alpha
                a1 = -2.0 * ((A - 1.0) + (A + 1.0) * (Math.Cos(w0)))
                a2 = (A + 1.0) + (A - 1.0) * (Math.Cos(w0)) - 2.0 * (Math.Sqrt(A)) * alpha
            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                Dim jω As Complex
                Dim A As Double
                jω = New Complex(0, FreqSweep / F)
                A = 10 ^ (dB / 40.0)

                ' At FreqSweep = 0 this is A·A/1 = A², the shelf gain; at high frequency it tends
                ' to 1.
                AnalogFunction = A * (jω * jω + (Math.Sqrt(A)) / Q * jω + A) / (A * jω * jω + (Math.Sqrt(A)) / Q * jω + 1.0)
                'Лоу шельф
            End Function
        End Class

        Class HighShelfFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' Mirror of the low shelf: coefficient sums give unity at DC and 4A²(1 + cos w0) over
            ''' 4(1 + cos w0) = A² at Nyquist.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                Dim A, alpha, w0 As Double
                w0 = (2.0 * Math.PI * F / Fs)
                alpha = Math.Sin(w0) / (2.0 * Q)
                A = Math.Sqrt(10 ^ (dB / 20.0))
                b0 = A * ((A + 1.0) + (A - 1.0) * (Math.Cos(w0)) + 2.0 * (Math.Sqrt(A)) * alpha)
                b1 = -2.0 * A * ((A - 1.0) + (A + 1.0) * (Math.Cos(w0)))
                b2 = A * ((A + 1.0) + (A - 1.0) * (Math.Cos(w0)) - 2.0 * (Math.Sqrt(A)) * alpha)
                a0 = (A + 1.0) - (A - 1.0) * Math.Cos(w0) + 2.0 * Math.Sqrt(A) * alpha
                a1 = 2.0 * ((A - 1.0) - (A + 1.0) * (Math.Cos(w0)))
                a2 = (A + 1.0) - (A - 1.0) * (Math.Cos(w0)) - 2.0 * (Math.Sqrt(A)) * alpha
            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                Dim jω As Complex
                Dim A As Double
                jω = New Complex(0, FreqSweep / F)
                A = 10 ^ (dB / 40.0)

                ' Tends to 1 at low frequency and to A² at high frequency.
                AnalogFunction = A * (A * jω * jω + Math.Sqrt(A) / Q * jω + 1.0) / (jω * jω + Math.Sqrt(A) / Q * jω + A)
            End Function
        End Class

        Class Dummy
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' The same values as Program_Notch's first section; a0 keeps the 1.0 from [Set], so
            ''' normalisation leaves them as written.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                b0 = 0.9899310706004608
                b1 = -1.9796613985176745
                b2 = 0.9899310706004608
                a1 = -1.9796613985176745
                a2 = 0.9798621412009217

            End Sub
            Public Overrides Function AnalogFunction(ByVal FreqSweep As Double) As Complex
                Dim jω As Complex
                Dim A As Double
                jω = New Complex(0, FreqSweep / F)
                A = 10 ^ (dB / 40.0)

                AnalogFunction = A * (A * jω * jω + Math.Sqrt(A) / Q * jω + 1.0) / (jω * jω + Math.Sqrt(A) / Q * jω + A)
            End Function
        End Class


        Class BlankFunction
            Inherits BaseFunction
            Sub New()
            End Sub
            ''' <summary>
            ''' Both members defer to BaseFunction, so [Set] leaves b0 = a0 = 1 and a flat 0 dB
            ''' response.
            ''' </summary>
            Public Overrides Sub CalcBiquads()
                MyBase.CalcBiquads()
            End Sub
            Public Overrides Function AnalogFunction(ByVal sF As Double) As Complex
                AnalogFunction = MyBase.AnalogFunction(sF)
            End Function
        End Class
    End Class


    Class TransferFunction
        'Всего от 20Гц до 20000Гц.
        Public Value(MaxF) As Complex 'точки по оси Y
        Public Frequency(MaxF) As Double
        Public Magnitude(MaxF) As Double
        Public Phase(MaxF) As Double
        Public GroupDelay(MaxF) As Double
        ''' <summary>
        ''' Arrays run 0 To MaxF, so each holds 1401 points.
        ''' </summary>
        Public Const MaxF As Integer = 1400
        Sub New(ByRef F As Func(Of Double, Complex))
            For i As Integer = 0 To MaxF
                ' f(i) = e^((i + 400)/200 + 1): e³ ≈ 20.1 Hz at i = 0 to e¹⁰ ≈ 22026 Hz at i =
                ' 1400, a step factor of e^(1/200) ≈ 1.005, about 460 points per decade.
                Frequency(i) = Math.Exp((i + 400) / 200 + 1)
            Next
            For i As Integer = 0 To MaxF
                Value(i) = F(Frequency(i))
                ' A zero response gives Log10(0) = -Infinity.
                Magnitude(i) = 20 * Math.Log10(Complex.Abs(Value(i)))
                ' Atan2 limits phase to -180°..180°, so it jumps by about 360° where the response
                ' crosses the negative real axis.
                Phase(i) = Math.Atan2(Value(i).Imag, Value(i).Real) * 180 / Math.PI
            Next
            Dim Add As Double
            For j As Integer = 0 To 2
                Add = 0
                'Непрерывность ФЧХ.
                For i As Integer = 1 To UBound(Phase)
                    ' Example: 170° then -170° differ by 340°, so Add = +360 and the second point
                    ' becomes 190°.
                    If Math.Abs(Phase(i - 1) - Phase(i)) > 300 Then
                        ' Add is replaced rather than summed and shifts every later point in the
                        ' pass, so a further wrap is only partly taken up in one pass; the three
                        ' outer passes take up the rest.
                        Add = 360 * Math.Sign(Phase(i - 1) - Phase(i))
                    End If
                    Phase(i) = Phase(i) + Add
                Next
            Next
            'Group Delay calculation
            For i As Integer = 1 To GroupDelay.Count - 1
                ' Phase difference in degrees over frequency difference in Hz, scaled by 100;
                ' phase falling as frequency rises gives a negative value.
                GroupDelay(i) = (Phase(i - 1) - Phase(i)) * 100 / (Frequency(i - 1) - Frequency(i))
            Next
            ' Point 0 has no left neighbour, so it copies point 1.
            GroupDelay(0) = GroupDelay(1)
        End Sub
        ''' <summary>
        ''' Both arrays need at least MaxF + 1 values on this same grid, since only indices are
        ''' matched; phase is re-derived from the product and unwrapped again.
        ''' </summary>
        Sub New(ByVal Value1() As Complex, ByVal Value2() As Complex)
            Dim Add As Double
            For i As Integer = 0 To MaxF
                Frequency(i) = Math.Exp((i + 400) / 200 + 1)
                Value(i) = Value1(i) * Value2(i)
                Magnitude(i) = 20 * Math.Log10(Complex.Abs(Value(i)))
                Phase(i) = Math.Atan2(Value(i).Imag, Value(i).Real) * 180 / Math.PI
            Next
            For j As Integer = 0 To 2
                Add = 0
                'Непрерывность ФЧХ.
                For i As Integer = 1 To UBound(Phase)
                    If Math.Abs(Phase(i - 1) - Phase(i)) > 300 Then
                        Add = 360 * Math.Sign(Phase(i - 1) - Phase(i))
                    End If
                    Phase(i) = Phase(i) + Add
                Next
            Next
            'Group Delay calculation
            For i As Integer = 1 To GroupDelay.Count - 1
                GroupDelay(i) = (Phase(i - 1) - Phase(i)) * 100 / (Frequency(i - 1) - Frequency(i))
            Next
            GroupDelay(0) = GroupDelay(1)
        End Sub
        ''' <summary>
        ''' Phase is the sum of the two already-unwrapped phases, so it stays continuous without
        ''' another pass; Magnitude equals the sum of the two dB curves.
        ''' </summary>
        Sub New(ByVal Value1 As TransferFunction, ByVal Value2 As TransferFunction)
            For j As Integer = 0 To MaxF
                Frequency(j) = Value1.Frequency(j)
                Value(j) = Value1.Value(j) * Value2.Value(j)
                Magnitude(j) = 20 * Math.Log10(Complex.Abs(Value(j)))
                Phase(j) = Value1.Phase(j) + Value2.Phase(j)
            Next
        End Sub
        ''' <summary>
        ''' Cascades two responses through the constructor above.
        ''' </summary>
        Public Shared Operator *(ByVal lhs As TransferFunction, ByVal rhs As TransferFunction) As TransferFunction
            Return New TransferFunction(lhs, rhs)
        End Operator
    End Class


    ''' <summary>
    ''' None = 0 is the default value, so an unset Rating scales by 1 in Z and RC.
    ''' </summary>
    Enum Rating
        k = 1
        M = 2
        uF = 3
        nF = 4
        pF = 5
        None = 0
    End Enum


End Module
