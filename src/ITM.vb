''' <summary>
''' Irregular Terrain Model (Longley-Rice), version 1.2.2, point-to-point mode, written from
''' G. A. Hufford, "The ITS Irregular Terrain Model, version 1.2.2: the Algorithm" (NTIA/ITS, 1995) and
''' A. G. Longley and P. L. Rice, ESSA Tech. Report ERL 65-ITS 67 (1968). Comments name the algorithm's
''' parts (hzns, zlsq1, dlthx, qlrpfl, lrprop, adiff, alos, ascat, avar, qerfi).
''' Landcover losses (see CoverLoss) are added to the ITM loss.
''' Thread safety: every input is copied from LRparms at the start of LR, all working state is held by the
''' instance and the results are written back at the end, so each thread must use its own New ITM.
''' </summary>
Public Class ITM
    ' Inputs, copied from LRparms
    Private fMHz As Double, ens As Double, hg(1) As Double
    Private klim As Integer, kdv As Integer, reflex As Boolean
    Private zt As Double, zl As Double, zc As Double
    ' Constants of one call: wave number (1/m), effective earth curvature (1/m), surface transfer impedance,
    ' frequency factors of the time variability, warning level of the inputs
    Private wn As Double, gme As Double, zgr As Double, zgi As Double, gm As Double, gp As Double, kwx0 As Integer
    ' Primary parameters of the current sub-profile
    Private dist As Double, dh As Double, he(1) As Double, dl(1) As Double, the(1) As Double, kwx As Integer
    ' Secondary parameters (lrprop, adiff, alos, ascat)
    Private dls(1) As Double, dlsa As Double, dla As Double, tha As Double, xae As Double, emd As Double, aed As Double
    Private wd1 As Double, xd1 As Double, afo As Double, qk As Double, aht As Double, xht As Double, wls As Double
    Private sAd As Double, sRr As Double, etq As Double, h0s As Double
    ' Results of the current sub-profile
    Private aref As Double, fspace As Double, avar As Double, forest As Double, urban As Double
    Private los As Boolean, scat As Boolean
    Private zs(250) As Double ' samples of the terrain irregularity (dlthx), reused

    ' Climate constants of avar (read-only, no state), one row per climate 1..7:
    ' bv1 bv2 xv1 xv2 xv3 | bsm1 bsm2 xsm1 xsm2 xsm3 | bsp1 bsp2 xsp1 xsp2 xsp3 | bsd1 bzd1 | bfm1 bfm2 bfm3 | bfp1 bfp2 bfp3
    Private Shared ReadOnly Clim(,) As Double = {
        {-9.67, 12.7, 144900.0, 190300.0, 133800.0, 2.13, 159.5, 762200.0, 123600.0, 94500.0, 2.11, 102.3, 636900.0, 134800.0, 95600.0, 1.224, 1.282, 1, 0, 0, 1, 0, 0},
        {-0.62, 9.19, 228900.0, 205200.0, 143600.0, 2.66, 7.67, 100400.0, 172500.0, 136400.0, 6.87, 15.53, 138700.0, 143700.0, 98600.0, 0.801, 2.161, 1, 0, 0, 0.93, 0.31, 2.0},
        {1.26, 15.5, 262600.0, 185200.0, 99800.0, 6.11, 6.65, 138200.0, 242200.0, 178600.0, 10.08, 9.6, 165300.0, 225700.0, 129700.0, 1.38, 1.282, 1, 0, 0, 1, 0, 0},
        {-9.21, 9.05, 84100.0, 101100.0, 98600.0, 1.98, 13.11, 139100.0, 132700.0, 193500.0, 3.68, 159.3, 464400.0, 93100.0, 94200.0, 1.0, 20.0, 1, 0, 0, 0.93, 0.19, 1.79},
        {-0.62, 9.19, 228900.0, 205200.0, 143600.0, 2.68, 7.16, 93700.0, 186800.0, 133500.0, 4.75, 8.12, 93200.0, 135900.0, 113400.0, 1.224, 1.282, 0.92, 0.25, 1.77, 0.93, 0.31, 2.0},
        {-0.39, 2.86, 141700.0, 315900.0, 167400.0, 6.86, 10.38, 187800.0, 169600.0, 108900.0, 8.58, 13.97, 216000.0, 152000.0, 122700.0, 1.518, 1.282, 1, 0, 0, 1, 0, 0},
        {3.15, 857.9, 2222000.0, 164800.0, 116300.0, 8.51, 169.8, 609800.0, 119900.0, 106600.0, 8.43, 8.19, 136200.0, 188500.0, 122900.0, 1.518, 1.282, 1, 0, 0, 1, 0, 0}}

    ''' <summary>
    ''' Path loss from site 1 (profile point 0) to every point i = Max(1, minrange) .. n, written to Sig(i + 3), each
    ''' from the sub-profile 0..i with the receiver HeightGain2 above point i. Points below minrange are left alone.
    ''' pfl(1) = n intervals, pfl(2) = interval (m), pfl(3 .. n + 3) = ground heights (m); pflct(i + 3) = landcover class,
    ''' LandH/LandD = class height (m) and density (1 = 100 %). mdvar 0..3 selects ITM's variability mode (single
    ''' message, individual, mobile, broadcast) with location variability included; time, location, situation in %.
    ''' Results for the whole profile go to prm: pathloss = fspace + aref + variability + urban + forest (dB);
    ''' HorizonAngle/HorizonDistance/EffectiveHeight = ITM's the, dl, he (from the terrain horizons when the path is
    ''' obstructed, from the smooth-earth fit when it is not); EarthCurvature = gme; los = 1 when no terrain point blocks
    ''' the ray; scat = 1 when the troposcatter line gives aref; lvar = the variability mode used (mdvar, 0 if invalid);
    ''' Rflex: see IFmode below; WeatherFlag = ITM's warning code kwx (0 fine, 1 caution, 2 default substituted,
    ''' 3 parameter combination out of range, 4 out of range), also the return value.
    ''' IFmode: 0 (any value but 2) = ITM 1.2.2 as published: within line of sight alos weighs the two-ray
    ''' (direct plus ground-reflected) attenuation into the extrapolated diffraction line, and Rflex holds the two-ray
    ''' attenuation relative to free space at the whole path's length (dB, negative when the rays reinforce; given for
    ''' information, aref already holds it through alos) when the path is clear and within the smooth-earth horizons.
    ''' 2 = the reflected ray is left out: alos is the extrapolated diffraction line alone, so within line of sight
    ''' aref follows that line, and Rflex = 0.
    ''' </summary>
    Public Function LR(ByRef prm As LRparms, pfl() As Double, LandH() As Double, LandD() As Double, pflct() As Byte, Sig() As Double) As Integer
        Dim n As Integer = CInt(pfl(1)), xi As Double = pfl(2), i As Integer, first As Integer, loss As Double
        fMHz = prm.freq : ens = prm.SurfaceRefractivity
        hg(0) = prm.HeightGain1 : hg(1) = prm.HeightGain2
        klim = prm.climate : kdv = prm.mdvar : reflex = (prm.IFmode <> 2)
        zt = InvQ(prm.time / 100) : zl = InvQ(prm.location / 100) : zc = InvQ(prm.situation / 100)
        first = Math.Max(1, prm.minrange)
        If n < 1 OrElse xi <= 0 OrElse fMHz <= 0 Then
            prm.WeatherFlag = 4
            Return 4
        End If
        Prepare(prm.epsilon, prm.sigma, prm.polarization)
        For i = first To n
            loss = SubPath(pfl, i, xi, LandH, LandD, pflct)
            Sig(i + 3) = loss
        Next
        If first > n Then loss = SubPath(pfl, n, xi, LandH, LandD, pflct)
        ' The state now belongs to the whole profile (i = n)
        prm.pathloss = loss
        prm.fspace = fspace
        prm.aref = aref
        prm.urban = urban
        prm.forest = forest
        prm.HorizonAngle1 = the(0) : prm.HorizonAngle2 = the(1)
        prm.HorizonDistance1 = dl(0) : prm.HorizonDistance2 = dl(1)
        prm.EffectiveHeight1 = he(0) : prm.EffectiveHeight2 = he(1)
        prm.EarthCurvature = gme
        prm.los = If(los, 1, 0)
        prm.scat = If(scat, 1, 0)
        prm.lvar = kdv
        prm.Rflex = 0
        If reflex AndAlso los AndAlso dist < dlsa Then prm.Rflex = TwoRay(dist)
        prm.WeatherFlag = kwx
        Return kwx
    End Function

    ' Constants of the call (qlrps) and of the climate and variability mode
    Private Sub Prepare(eps As Double, sgm As Double, pol As Integer)
        kwx0 = 0
        wn = fMHz / 47.7
        gme = 0.000000157 * (1 - 0.04665 * Math.Exp(ens / 179.3))
        ' zgnd = sqrt(zq - 1), zq = eps + j 376.62 sgm / wn; divided by zq for vertical polarization
        Dim ai As Double = 376.62 * sgm / wn, ar As Double = eps - 1, m As Double = Math.Sqrt(ar * ar + ai * ai)
        zgr = Math.Sqrt(0.5 * (m + ar)) : zgi = Math.Sqrt(0.5 * (m - ar))
        If pol <> 0 Then
            m = eps * eps + ai * ai
            ar = (zgr * eps + zgi * ai) / m
            zgi = (zgi * eps - zgr * ai) / m
            zgr = ar
        End If
        If klim < 1 OrElse klim > 7 Then klim = 5 : kwx0 = 2
        If kdv < 0 OrElse kdv > 3 Then kdv = 0 : kwx0 = 2
        Dim k As Integer = klim - 1, q As Double = Math.Log(0.133 * wn)
        gm = Clim(k, 17) + Clim(k, 18) / ((Clim(k, 19) * q) ^ 2 + 1)
        gp = Clim(k, 20) + Clim(k, 21) / ((Clim(k, 22) * q) ^ 2 + 1)
    End Sub

    ' Total loss of the sub-profile 0..np (qlrpfl, lrprop, avar, free space, landcover)
    Private Function SubPath(pfl() As Double, np As Integer, xi As Double, LandH() As Double, LandD() As Double, pflct() As Byte) As Double
        Dim j As Integer, q As Double, za As Double, zb As Double, xl0 As Double, xl1 As Double
        kwx = kwx0
        dist = np * xi
        los = Horizons(pfl, np, xi)
        CoverLoss(pfl, np, xi, LandH, LandD, pflct)
        ' Terrain irregularity and effective antenna heights
        xl0 = Math.Min(15 * hg(0), 0.1 * dl(0))
        xl1 = dist - Math.Min(15 * hg(1), 0.1 * dl(1))
        dh = Irregularity(pfl, np, xi, xl0, xl1)
        If dl(0) + dl(1) > 1.5 * dist Then
            FitProfile(pfl, np, xi, xl0, xl1, za, zb)
            he(0) = hg(0) + Math.Max(pfl(3) - za, 0)
            he(1) = hg(1) + Math.Max(pfl(np + 3) - zb, 0)
            For j = 0 To 1 : dl(j) = SmoothHorizon(he(j)) : Next
            q = dl(0) + dl(1)
            If q <= dist Then
                q = (dist / q) ^ 2
                For j = 0 To 1
                    he(j) *= q
                    dl(j) = SmoothHorizon(he(j))
                Next
            End If
            For j = 0 To 1
                q = Math.Sqrt(2 * he(j) / gme)
                the(j) = (0.65 * dh * (q / dl(j) - 1) - 2 * he(j)) / q
            Next
        Else
            FitProfile(pfl, np, xi, xl0, 0.9 * dl(0), za, q)
            FitProfile(pfl, np, xi, dist - 0.9 * dl(1), xl1, q, zb)
            he(0) = hg(0) + Math.Max(pfl(3) - za, 0)
            he(1) = hg(1) + Math.Max(pfl(np + 3) - zb, 0)
        End If
        aref = Reference()
        avar = Variability()
        fspace = 32.45 + 20 * Math.Log10(fMHz * dist / 1000)
        Return fspace + avar + forest + urban
    End Function

    Private Function SmoothHorizon(h As Double) As Double
        Return Math.Sqrt(2 * h / gme) * Math.Exp(-0.07 * Math.Sqrt(dh / Math.Max(h, 5)))
    End Function

    ' Horizon angles and distances seen from both antennas (hzns); True when no point blocks the ray
    Private Function Horizons(pfl() As Double, np As Integer, xi As Double) As Boolean
        Dim za As Double = pfl(3) + hg(0), zb As Double = pfl(np + 3) + hg(1), qc As Double = 0.5 * gme
        Dim sa As Double = 0, sb As Double = dist, q As Double, k As Integer, clear As Boolean = True
        q = (zb - za) / dist
        the(0) = q - qc * dist
        the(1) = -q - qc * dist
        dl(0) = dist : dl(1) = dist
        For k = 1 To np - 1
            sa += xi : sb -= xi
            q = pfl(k + 3) - (qc * sa + the(0)) * sa - za
            If q > 0 Then
                the(0) += q / sa : dl(0) = sa : clear = False
            End If
            If Not clear Then
                q = pfl(k + 3) - (qc * sb + the(1)) * sb - zb
                If q > 0 Then the(1) += q / sb : dl(1) = sb
            End If
        Next
        Return clear
    End Function

    ' Landcover losses by Weissberger's modified exponential decay model, L = 1.33 f^0.284 d^0.588 dB
    ' (d > 14 m) or 0.45 f^0.284 d dB (d <= 14 m), f in GHz, used for vegetation (forest) and, with the same law,
    ' for built-up class 14 (urban). d is the effective depth: the length of the ray that runs below the top of the
    ' cover, each profile interval weighted by its class density, held to the model's range of 400 m. The ray is the straight line between the antenna
    ' tops over the earth-curved profile or, when obstructed, the two rays from the antennas to their horizons.
    Private Sub CoverLoss(pfl() As Double, np As Integer, xi As Double, LandH() As Double, LandD() As Double, pflct() As Byte)
        Dim k As Integer, c As Integer, x As Double, y As Double, w As Double, df As Double = 0, du As Double = 0
        Dim za As Double = pfl(3) + hg(0), zb As Double = pfl(np + 3) + hg(1), qc As Double = 0.5 * gme
        forest = 0 : urban = 0
        If pflct Is Nothing OrElse LandH Is Nothing OrElse LandD Is Nothing Then Exit Sub
        For k = 0 To np
            c = pflct(k + 3)
            If c > UBound(LandH) OrElse c > UBound(LandD) OrElse LandH(c) <= 0 OrElse LandD(c) <= 0 Then Continue For
            x = k * xi
            If x <= dl(0) Then
                y = za + (the(0) + qc * x) * x
            ElseIf x >= dist - dl(1) Then
                y = zb + (the(1) + qc * (dist - x)) * (dist - x)
            Else
                Continue For ' between the horizons the wave passes above the terrain
            End If
            If y - pfl(k + 3) < LandH(c) Then
                w = LandD(c) * xi
                If k = 0 OrElse k = np Then w *= 0.5
                If c = 14 Then du += w Else df += w
            End If
        Next
        forest = Weissberger(df) : urban = Weissberger(du)
    End Sub

    Private Function Weissberger(d As Double) As Double
        If d <= 0 Then Return 0
        d = Math.Min(d, 400)
        Dim f As Double = (fMHz / 1000) ^ 0.284
        If d <= 14 Then Return 0.45 * f * d
        Return 1.33 * f * d ^ 0.588
    End Function

    ' Least-squares line through arr(off + ja .. off + jb), end points weighted one half (zlsq1);
    ' y0 and yn are the line's values at index 0 and index xn
    Private Sub FitLine(arr() As Double, off As Integer, ja As Integer, jb As Integer, xn As Double, ByRef y0 As Double, ByRef yn As Double)
        Dim w As Double = jb - ja, xc As Double = ja + 0.5 * w, j As Integer
        Dim a As Double = 0.5 * (arr(off + ja) + arr(off + jb))
        Dim b As Double = 0.25 * (arr(off + jb) - arr(off + ja)) * w
        For j = ja + 1 To jb - 1
            a += arr(off + j)
            b += arr(off + j) * (j - xc)
        Next
        a /= w
        b = b * 12 / ((w * w + 2) * w)
        y0 = a - b * xc
        yn = a + b * (xn - xc)
    End Sub

    ' Line fitted to the profile between distances x1 and x2; values at both ends of the sub-profile
    Private Sub FitProfile(pfl() As Double, np As Integer, xi As Double, x1 As Double, x2 As Double, ByRef y0 As Double, ByRef yn As Double)
        Dim ja As Integer = CInt(Math.Floor(Math.Max(x1 / xi, 0)))
        Dim jb As Integer = np - CInt(Math.Floor(Math.Max(np - x2 / xi, 0)))
        If jb <= ja Then
            ja = Math.Max(ja - 1, 0)
            jb = Math.Min(jb + 1, np)
        End If
        FitLine(pfl, 3, ja, jb, np, y0, yn)
    End Sub

    ' Terrain irregularity dh: interdecile range of the heights about a fitted line between x1 and x2 (dlthx)
    Private Function Irregularity(pfl() As Double, np As Integer, xi As Double, x1 As Double, x2 As Double) As Double
        Dim xa As Double = x1 / xi, xb As Double = x2 / xi
        If xb - xa < 2 Then Return 0
        Dim ka As Integer = Math.Min(Math.Max(4, CInt(Math.Floor(0.1 * (xb - xa + 8)))), 25)
        Dim ns As Integer = 10 * ka - 5, j As Integer, k As Integer, p As Double, y0 As Double, yn As Double
        Dim stp As Double = (xb - xa) / (ns - 1)
        For j = 0 To ns - 1
            p = xa + j * stp
            k = Math.Min(CInt(Math.Floor(p)), np - 1)
            zs(j) = pfl(k + 3) + (pfl(k + 4) - pfl(k + 3)) * (p - k)
        Next
        FitLine(zs, 0, 0, ns - 1, ns - 1, y0, yn)
        stp = (yn - y0) / (ns - 1)
        For j = 0 To ns - 1
            zs(j) -= y0 + j * stp
        Next
        Array.Sort(zs, 0, ns)
        Return (zs(ns - ka) - zs(ka - 1)) / (1 - 0.8 * Math.Exp(-(x2 - x1) / 50000.0))
    End Function

    Private Sub Warn(level As Integer)
        If level > kwx Then kwx = level
    End Sub

    ' Reference attenuation aref (lrprop): line of sight, diffraction or troposcatter
    Private Function Reference() As Double
        Dim j As Integer, a As Double
        For j = 0 To 1
            dls(j) = Math.Sqrt(2 * he(j) / gme)
        Next
        dlsa = dls(0) + dls(1)
        dla = dl(0) + dl(1)
        tha = Math.Max(the(0) + the(1), -dla * gme)
        ' Ranges of validity
        If wn < 0.838 OrElse wn > 210 Then Warn(1)
        For j = 0 To 1
            If hg(j) < 1 OrElse hg(j) > 1000 Then Warn(1)
            If Math.Abs(the(j)) > 0.2 OrElse dl(j) < 0.1 * dls(j) OrElse dl(j) > 3 * dls(j) Then Warn(3)
            If hg(j) < 0.5 OrElse hg(j) > 3000 Then kwx = 4
        Next
        If ens < 250 OrElse ens > 400 OrElse gme < 0.000000075 OrElse gme > 0.00000025 OrElse zgr <= Math.Abs(zgi) OrElse wn < 0.419 OrElse wn > 420 Then kwx = 4
        If dist > 1000000.0 Then Warn(1)
        If dist < Math.Abs(he(0) - he(1)) / 0.2 Then Warn(3)
        If dist < 1000 OrElse dist > 2000000.0 Then kwx = 4
        ' Diffraction line through two distances beyond the smooth-earth horizons
        DiffractionInit()
        xae = (wn * gme * gme) ^ (-1 / 3)
        Dim d3 As Double = Math.Max(dlsa, 1.3787 * xae + dla), d4 As Double = d3 + 2.7574 * xae
        Dim a3 As Double = Diffraction(d3), a4 As Double = Diffraction(d4)
        emd = (a4 - a3) / (d4 - d3)
        aed = a3 - emd * d3
        scat = False
        If dist < dlsa Then
            a = LineOfSight()
        Else
            a = Beyond()
        End If
        Return Math.Max(a, 0)
    End Function

    ' Line-of-sight region: aref = ael + ak1 d + ak2 ln d through alos at d0, d1 and the diffraction line at dlsa
    Private Function LineOfSight() As Double
        Dim d0 As Double, d1 As Double, d2 As Double, a0 As Double, a1 As Double, a2 As Double, q As Double
        Dim ak1 As Double, ak2 As Double, wq As Boolean = False
        wls = 0.021 / (0.021 + wn * dh / Math.Max(10000.0, dlsa))
        d2 = dlsa : a2 = aed + d2 * emd
        d0 = 1.908 * wn * he(0) * he(1)
        If aed >= 0 Then
            d0 = Math.Min(d0, 0.5 * dla)
            d1 = d0 + 0.25 * (dla - d0)
        Else
            d1 = Math.Max(-aed / emd, 0.25 * dla)
        End If
        a1 = LosAtt(d1)
        If d0 < d1 Then
            a0 = LosAtt(d0)
            q = Math.Log(d2 / d0)
            ak2 = Math.Max(0, ((d2 - d0) * (a1 - a0) - (d1 - d0) * (a2 - a0)) / ((d2 - d0) * Math.Log(d1 / d0) - (d1 - d0) * q))
            wq = aed >= 0 OrElse ak2 > 0
            If wq Then
                ak1 = (a2 - a0 - ak2 * q) / (d2 - d0)
                If ak1 < 0 Then
                    ak1 = 0
                    ak2 = Math.Max(a2 - a0, 0) / q
                    If ak2 = 0 Then ak1 = emd
                End If
            End If
        End If
        If Not wq Then
            ak1 = Math.Max(a2 - a1, 0) / (d2 - d1)
            ak2 = 0
            If ak1 = 0 Then ak1 = emd
        End If
        Return a2 + ak1 * (dist - d2) + ak2 * Math.Log(dist / d2)
    End Function

    ' Line-of-sight attenuation at distance d (alos): the two-ray attenuation weighted by wls into the
    ' extrapolated diffraction line. Without the reflected ray (IFmode 2) only the extrapolated line remains.
    Private Function LosAtt(d As Double) As Double
        Dim a As Double = aed + emd * d
        If Not reflex Then Return a
        Return (TwoRay(d) - a) * wls + a
    End Function

    ' Attenuation relative to free space of the direct plus the ground-reflected ray at distance d (part of alos),
    ' with ITM's reflection coefficient reduced by the terrain roughness
    Private Function TwoRay(d As Double) As Double
        Dim q As Double = (1 - 0.8 * Math.Exp(-d / 50000.0)) * dh
        Dim s As Double = 0.78 * q * Math.Exp(-(q / 16) ^ 0.25)
        q = he(0) + he(1)
        Dim sps As Double = q / Math.Sqrt(d * d + q * q)
        ' R = (sps - zgnd) / (sps + zgnd) * exp(-min(10, wn s sps))
        Dim nr As Double = sps - zgr, dr As Double = sps + zgr
        Dim m As Double = Math.Exp(-Math.Min(10, wn * s * sps)) / (dr * dr + zgi * zgi)
        Dim rr As Double = (nr * dr - zgi * zgi) * m, ri As Double = -zgi * (dr + nr) * m
        q = rr * rr + ri * ri
        If q < 0.25 OrElse q < sps Then
            m = Math.Sqrt(sps / q) : rr *= m : ri *= m
        End If
        q = 2 * wn * he(0) * he(1) / d ' phase difference of the two rays
        If q > 1.57 Then q = 3.14 - 2.4649 / q
        Return -4.343 * Math.Log((Math.Cos(q) + rr) ^ 2 + (ri - Math.Sin(q)) ^ 2)
    End Function

    ' Beyond the smooth-earth horizon: diffraction line, or troposcatter line past dx
    Private Function Beyond() As Double
        ScatterInit()
        Dim d5 As Double = dla + 200000.0, d6 As Double = d5 + 200000.0, ems As Double, aes As Double, dx As Double
        Dim a6 As Double = Scatter(d6), a5 As Double = Scatter(d5)
        If a5 < 1000 Then
            ems = (a6 - a5) / 200000.0
            dx = Math.Max(dlsa, Math.Max(dla + 0.3 * xae * Math.Log(47.7 * wn), (a5 - aed - ems * d5) / (emd - ems)))
            aes = (emd - ems) * dx + aed
        Else
            ems = emd : aes = aed : dx = 10000000.0
        End If
        If dist > dx Then
            scat = True
            Return aes + ems * dist
        End If
        Return aed + emd * dist
    End Function

    ' Constants of the diffraction attenuation (adiff with d = 0)
    Private Sub DiffractionInit()
        Dim j As Integer, a As Double, wa As Double, pk As Double, q As Double
        q = hg(0) * hg(1)
        wd1 = Math.Sqrt(1 + (he(0) * he(1) - q) / (q + 10))
        xd1 = dla + tha / gme
        q = (1 - 0.8 * Math.Exp(-dlsa / 50000.0)) * dh
        q *= 0.78 * Math.Exp(-(q / 16) ^ 0.25)
        afo = Math.Min(15, 2.171 * Math.Log(1 + 0.000477 * hg(0) * hg(1) * wn * q))
        qk = 1 / Math.Sqrt(zgr * zgr + zgi * zgi)
        aht = 20 : xht = 0
        For j = 0 To 1
            a = 0.5 * dl(j) * dl(j) / he(j)
            wa = (a * wn) ^ (1 / 3)
            pk = qk / wa
            q = (1.607 - pk) * 151 * wa * dl(j) / a
            xht += q
            aht += Fht(q, pk)
        Next
    End Sub

    ' Diffraction attenuation (adiff): double knife edge and smooth rounded earth weighted by terrain roughness
    Private Function Diffraction(d As Double) As Double
        Dim th As Double = tha + d * gme, ds As Double = d - dla
        Dim q As Double = 0.0795775 * wn * ds * th * th
        Dim ak As Double = Aknfe(q * dl(0) / (ds + dl(0))) + Aknfe(q * dl(1) / (ds + dl(1)))
        Dim a As Double = ds / th, wa As Double = (a * wn) ^ (1 / 3), pk As Double = qk / wa
        q = (1.607 - pk) * 151 * wa * th + xht
        ' Where the geometry lies so far outside ITM's range (kwx 3 or 4) that the rounded-earth term is undefined,
        ' the knife-edge term stands alone
        If Not q > 0 Then Return ak + afo
        Dim ar As Double = 0.05751 * q - 4.343 * Math.Log(q) - aht
        q = (wd1 + xd1 / d) * Math.Min((1 - 0.8 * Math.Exp(-d / 50000.0)) * dh * wn, 6283.2)
        Dim wd As Double = 25.1 / (25.1 + Math.Sqrt(q))
        Return ar * wd + (1 - wd) * ak + afo
    End Function

    ' Knife-edge attenuation for v^2 (aknfe)
    Private Function Aknfe(v2 As Double) As Double
        If v2 < 5.76 Then Return 6.02 + 9.11 * Math.Sqrt(v2) - 1.27 * v2
        Return 12.953 + 4.343 * Math.Log(v2)
    End Function

    ' Height-gain function of the smooth-earth diffraction (fht)
    Private Function Fht(x As Double, pk As Double) As Double
        Dim w As Double, f As Double
        If x < 200 Then
            w = -Math.Log(pk)
            If pk < 0.00001 OrElse x * w ^ 3 > 5495 Then
                f = -117
                If x > 1 Then f += 17.372 * Math.Log(x)
            Else
                f = 0.000025 * x * x / pk - 8.686 * w - 15
            End If
        Else
            f = 0.05751 * x - 4.343 * Math.Log(x)
            If x < 2000 Then
                w = 0.0134 * x * Math.Exp(-0.005 * x)
                f = (1 - w) * f + w * (17.372 * Math.Log(x) - 117)
            End If
        End If
        Return f
    End Function

    ' Constants of the troposcatter attenuation (ascat with d = 0)
    Private Sub ScatterInit()
        sAd = dl(0) - dl(1) : sRr = he(1) / he(0)
        If sAd < 0 Then
            sAd = -sAd : sRr = 1 / sRr
        End If
        etq = (0.00000567 * ens - 0.00232) * ens + 0.031
        h0s = -15
    End Sub

    ' Troposcatter attenuation at distance d (ascat); 1001 when it does not apply
    Private Function Scatter(d As Double) As Double
        Dim h0 As Double, th As Double
        If h0s > 15 Then
            h0 = h0s
        Else
            th = the(0) + the(1) + d * gme
            Dim r1 As Double = 2 * wn * th * he(0), r2 As Double = 2 * wn * th * he(1)
            If r1 < 0.2 AndAlso r2 < 0.2 Then Return 1001
            Dim ss As Double = (d - sAd) / (d + sAd), q As Double
            q = sRr / ss
            ss = Math.Max(0.1, ss)
            q = Math.Min(Math.Max(0.1, q), 10)
            Dim z0 As Double = (d - sAd) * (d + sAd) * th * 0.25 / d
            Dim et As Double = (etq * Math.Exp(-Math.Min(1.7, z0 / 8000.0) ^ 6) + 1) * z0 / 1755.6
            Dim ett As Double = Math.Max(et, 1)
            h0 = (H0f(r1, ett) + H0f(r2, ett)) * 0.5
            h0 += Math.Min(h0, (1.38 - Math.Log(ett)) * Math.Log(ss) * Math.Log(q) * 0.49)
            h0 = Math.Max(h0, 0)
            If et < 1 Then h0 = et * h0 + (1 - et) * 4.343 * Math.Log(((1 + 1.4142 / r1) * (1 + 1.4142 / r2)) ^ 2 * (r1 + r2) / (r1 + r2 + 2.8284))
            If h0 > 15 AndAlso h0s >= 0 Then h0 = h0s
        End If
        h0s = h0
        th = tha + d * gme
        Return Ahd(th * d) + 4.343 * Math.Log(47.7 * wn * th ^ 4) - 0.1 * (ens - 301) * Math.Exp(-th * d / 40000.0) + h0
    End Function

    ' Frequency gain function of the troposcatter (h0f), interpolated in the efficiency et
    Private Function H0f(r As Double, et As Double) As Double
        Dim it As Integer = CInt(Math.Floor(et)), q As Double = 0, x As Double = 1 / (r * r), h As Double
        If it <= 0 Then
            it = 1
        ElseIf it >= 5 Then
            it = 5
        Else
            q = et - it
        End If
        h = 4.343 * Math.Log((H0a(it - 1) * x + H0b(it - 1)) * x + 1)
        If q <> 0 Then h = (1 - q) * h + q * 4.343 * Math.Log((H0a(it) * x + H0b(it)) * x + 1)
        Return h
    End Function
    Private Shared ReadOnly H0a() As Double = {25, 80, 177, 395, 705}, H0b() As Double = {24, 45, 68, 80, 105}

    ' Attenuation function of the scatter angle-distance product (ahd)
    Private Function Ahd(td As Double) As Double
        If td <= 10000.0 Then Return 133.4 + 0.000332 * td - 4.343 * Math.Log(td)
        If td <= 70000.0 Then Return 104.6 + 0.000212 * td - 1.086 * Math.Log(td)
        Return 71.8 + 0.000157 * td + 2.171 * Math.Log(td)
    End Function

    ' Variability (avar): attenuation not exceeded for the time, location and situation percentages
    Private Function Variability() As Double
        Dim k As Integer = klim - 1, q As Double
        Dim dexa As Double = Math.Sqrt(18000000.0 * he(0)) + Math.Sqrt(18000000.0 * he(1)) + (575700000000000.0 / wn) ^ (1 / 3)
        Dim de As Double = If(dist < dexa, 130000.0 * dist / dexa, 130000.0 + dist - dexa)
        Dim vmd As Double = Curve(k, 0, de)
        Dim sgtm As Double = Curve(k, 5, de) * gm
        Dim sgtp As Double = Curve(k, 10, de) * gp
        Dim sgtd As Double = sgtp * Clim(k, 15), zd As Double = Clim(k, 16)
        Dim tgtd As Double = (sgtp - sgtd) * zd
        q = (1 - 0.8 * Math.Exp(-dist / 50000.0)) * dh * wn
        Dim sgl As Double = 10 * q / (q + 13)
        Dim vs0 As Double = (5 + 3 * Math.Exp(-de / 100000.0)) ^ 2
        Dim t As Double = zt, l As Double = zl, c As Double = zc, sgt As Double, vs As Double, yr As Double, sgc As Double
        Select Case kdv
            Case 0 : t = c : l = c ' single message
            Case 1 : l = c         ' individual
            Case 2 : l = t         ' mobile
        End Select
        If Math.Abs(t) > 3.1 OrElse Math.Abs(l) > 3.1 OrElse Math.Abs(c) > 3.1 Then Warn(1)
        If t < 0 Then
            sgt = sgtm
        ElseIf t <= zd Then
            sgt = sgtp
        Else
            sgt = sgtd + tgtd / t
        End If
        vs = vs0 + (sgt * t) ^ 2 / (7.8 + c * c) + (sgl * l) ^ 2 / (24 + c * c)
        Select Case kdv
            Case 0 : yr = 0 : sgc = Math.Sqrt(sgt * sgt + sgl * sgl + vs)
            Case 1 : yr = sgt * t : sgc = Math.Sqrt(sgl * sgl + vs)
            Case 2 : yr = Math.Sqrt(sgt * sgt + sgl * sgl) * t : sgc = Math.Sqrt(vs)
            Case Else : yr = sgt * t + sgl * l : sgc = Math.Sqrt(vs)
        End Select
        q = aref - vmd - yr - sgc * c
        If q < 0 Then q = q * (29 - q) / (29 - 10 * q)
        Return q
    End Function

    ' Climate curve of the effective distance de, constants from column col of the climate row k
    Private Function Curve(k As Integer, col As Integer, de As Double) As Double
        Dim r As Double = (de / Clim(k, col + 2)) ^ 2
        Return (Clim(k, col) + Clim(k, col + 1) / (1 + ((de - Clim(k, col + 3)) / Clim(k, col + 4)) ^ 2)) * r / (1 + r)
    End Function

    ' Standard normal deviate exceeded with probability q (qerfi; Abramowitz and Stegun 26.2.23)
    Private Function InvQ(q As Double) As Double
        Dim x As Double = 0.5 - q
        Dim t As Double = Math.Sqrt(-2 * Math.Log(Math.Max(0.5 - Math.Abs(x), 0.000001)))
        t -= ((0.010328 * t + 0.802853) * t + 2.515516698) / (((0.001308 * t + 0.189269) * t + 1.432788) * t + 1)
        Return If(x < 0, -t, t)
    End Function
End Class
