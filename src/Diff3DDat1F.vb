''' <summary>
''' A form for editing settings held in the shared Diff3DCom module: the point and surface boundary
''' counts, Tempi, Kvisc, KBodyForce and InitDataV. Load fills six text boxes and records the
''' current counts and InitDataV as the baseline. Button1 runs SpecSet, which grows boundary arrays,
''' sets KdataChange when any value differs from its baseline, then opens Diff3DDat1Fa. Button2
''' opens Diff3DDat0 without saving.
''' </summary>
Public Class Diff3DDat1F

    ''' <summary>
    ''' InitDataV as of Load or the last SpecSet, used to detect a change and a switch from zero to
    ''' positive.
    ''' </summary>
    Dim InitVb As Integer

    ''' <summary>
    ''' ReDim without Preserve clears the arrays, so rows 1..NboundPVb are buffered and restored.
    ''' For example, growing from 3 to 5 keeps rows 1–3 and leaves rows 4–5 zeroed.
    ''' </summary>
    Private Sub BDatSet()
        Dim Jos, Jf As Integer
        Dim NrestPb(Diff3DCom.NboundPVb), JfixPb(Diff3DCom.NboundPVb, Diff3DCom.NdimV) As Integer
        Dim VfixPb(Diff3DCom.NboundPVb, Diff3DCom.NdimV) As Single

        For Jos = 1 To Diff3DCom.NboundPVb
            NrestPb(Jos) = Diff3DCom.NrestPV(Jos)
            For Jf = 1 To Diff3DCom.NdimV
                JfixPb(Jos, Jf) = Diff3DCom.JfixP(Jos, Jf)
                VfixPb(Jos, Jf) = Diff3DCom.VfixP(Jos, Jf)
            Next
        Next
        ReDim Diff3DCom.NrestPV(Diff3DCom.NboundPV), Diff3DCom.JfixP(Diff3DCom.NboundPV, Diff3DCom.NdimV)
        ReDim Diff3DCom.VfixP(Diff3DCom.NboundPV, Diff3DCom.NdimV)

        For Jos = 1 To Diff3DCom.NboundPVb
            Diff3DCom.NrestPV(Jos) = NrestPb(Jos)
            For Jf = 1 To Diff3DCom.NdimV
                Diff3DCom.JfixP(Jos, Jf) = JfixPb(Jos, Jf)
                Diff3DCom.VfixP(Jos, Jf) = VfixPb(Jos, Jf)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Same buffer-and-restore approach as BDatSet for the surface arrays, including both
    ''' KsurfRestV columns per row.
    ''' </summary>
    Private Sub BSDatSet()
        Dim Jos, k, Jf As Integer
        Dim KsurfRestVb(Diff3DCom.NboundSVb, 2), JfixSb(Diff3DCom.NboundSVb, Diff3DCom.NdimV) As Integer
        Dim VfixSb(Diff3DCom.NboundSVb, Diff3DCom.NdimV) As Single

        For Jos = 1 To Diff3DCom.NboundSVb
            For k = 1 To 2
                KsurfRestVb(Jos, k) = Diff3DCom.KsurfRestV(Jos, k)
            Next
            For Jf = 1 To Diff3DCom.NdimV
                JfixSb(Jos, Jf) = Diff3DCom.JfixS(Jos, Jf)
                VfixSb(Jos, Jf) = Diff3DCom.VfixS(Jos, Jf)
            Next
        Next
        ReDim Diff3DCom.KsurfRestV(Diff3DCom.NboundSV, 2), Diff3DCom.JfixS(Diff3DCom.NboundSV, Diff3DCom.NdimV)
        ReDim Diff3DCom.VfixS(Diff3DCom.NboundSV, Diff3DCom.NdimV)

        For Jos = 1 To Diff3DCom.NboundSVb
            For k = 1 To 2
                Diff3DCom.KsurfRestV(Jos, k) = KsurfRestVb(Jos, k)
            Next
            For Jf = 1 To Diff3DCom.NdimV
                Diff3DCom.JfixS(Jos, Jf) = JfixSb(Jos, Jf)
                Diff3DCom.VfixS(Jos, Jf) = VfixSb(Jos, Jf)
            Next
        Next

    End Sub

    Private Sub SpecSet()
        Dim TempiB As Single, KviscB As Integer, KBodyForceB As Integer


        ' Val turns non-numeric text into 0 rather than failing.
        Diff3DCom.NboundPV = Val(TextBox4.Text)
        Diff3DCom.NboundSV = Val(TextBox5.Text)

        If Diff3DCom.NboundPVb <> Diff3DCom.NboundPV Or Diff3DCom.NboundSVb <> Diff3DCom.NboundSV Then
            Diff3DCom.KdataChange = 1
        End If

        ' Arrays are resized only when a count grows. A smaller count leaves the arrays and their
        ' extra rows as they are.
        If Diff3DCom.NboundPV > Diff3DCom.NboundPVb Then
            BDatSet()
        End If

        If Diff3DCom.NboundSV > Diff3DCom.NboundSVb Then
            BSDatSet()
        End If

        TempiB = Diff3DCom.Tempi
        Diff3DCom.Tempi = Val(TextBox6.Text)
        If TempiB <> Diff3DCom.Tempi Then Diff3DCom.KdataChange = 1

        KviscB = Diff3DCom.Kvisc
        Diff3DCom.Kvisc = Val(TextBox8.Text)
        If KviscB <> Diff3DCom.Kvisc Then Diff3DCom.KdataChange = 1


        KBodyForceB = Diff3DCom.KBodyForce
        Diff3DCom.KBodyForce = Val(TextBox9.Text)
        If KBodyForceB <> Diff3DCom.KBodyForce Then Diff3DCom.KdataChange = 1


        Diff3DCom.InitDataV = Val(TextBox10.Text)
        If InitVb <> Diff3DCom.InitDataV Then Diff3DCom.KdataChange = 1
        ' Vinit is allocated, zeroed and sized by Npoint only on the first move from 0 to a
        ' positive value. Changing between positive values keeps its contents.
        If Diff3DCom.InitDataV > 0 Then
            If InitVb = 0 Then
                ReDim Diff3DCom.Vinit(Diff3DCom.Npoint, Diff3DCom.NdimV)
            End If
        End If

        ' The baselines update only after the comparisons and resizes, because those read the old
        ' counts.
        Diff3DCom.NboundPVb = Diff3DCom.NboundPV
        Diff3DCom.NboundSVb = Diff3DCom.NboundSV
        InitVb = Diff3DCom.InitDataV

    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        SpecSet()
        Diff3DCom.KStage = 0

        Dim Dat1Fa As New Diff3DDat1Fa
        Dat1Fa.Show()
        Me.Close()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim Dat0 As New Diff3DDat0
        Dat0.Show()
        Me.Close()

    End Sub



    Private Sub Diff3DDat1F_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        TextBox4.Text = LTrim(Str(Diff3DCom.NboundPV))
        TextBox5.Text = LTrim(Str(Diff3DCom.NboundSV))
        TextBox6.Text = LTrim(Str(Diff3DCom.Tempi))
        TextBox8.Text = LTrim(Str(Diff3DCom.Kvisc))
        TextBox9.Text = LTrim(Str(Diff3DCom.KBodyForce))
        TextBox10.Text = LTrim(Str(Diff3DCom.InitDataV))
        ' These baselines give SpecSet the old array sizes it needs for buffering.
        Diff3DCom.NboundPVb = Diff3DCom.NboundPV
        Diff3DCom.NboundSVb = Diff3DCom.NboundSV
        InitVb = Diff3DCom.InitDataV

    End Sub
End Class
