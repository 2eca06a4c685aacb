' Each test starts the built program in a fresh folder that holds a copy of data/ with the cells a case changes,
' then reads what it wrote. One process per run: Main keeps module state (TrnLen) across calls.
Public Class RunTests

    ''' <summary>
    ''' One run of the program in its own temporary folder. The constructor does all the work, so
    ''' building a Run blocks until the process has exited and its output files are on disk.
    ''' </summary>
    Private Class Run
        ''' <summary>
        ''' Each instance gets a new unique subdirectory, so runs with different edits never read
        ''' each other's outputs.
        ''' </summary>
        Public ReadOnly Dir As String = Directory.CreateTempSubdirectory("SingleTrainSim").FullName
        Public ReadOnly Out As String

        ''' <summary>
        ''' Each edit names a copied file, a zero-based line (0 is the header) and a zero-based
        ''' cell. With no edits the run uses the data exactly as found.
        ''' </summary>
        Public Sub New(ParamArray edits As (File As String, Row As Integer, Col As Integer, Value As String)())
            Dim data = New DirectoryInfo(AppContext.BaseDirectory)
            ' Walks up from the test binaries' folder until one of them holds data/RunSpecs.csv.
            ' If no ancestor does, data becomes Nothing and the loop throws.
            Do Until File.Exists(Path.Combine(data.FullName, "data", "RunSpecs.csv"))
                data = data.Parent
            Loop
            ' Only these seven files are copied, so the working directory holds nothing else
            ' before the program runs.
            For Each name In {"RunSpecs.csv", "ParametersData.csv", "AlignmentData.csv", "pctPwr.csv",
                              "EffDcToWh.csv", "EffTnkToDc.csv", "TrainData.csv"}
                File.Copy(Path.Combine(data.FullName, "data", name), Path.Combine(Dir, name))
            Next
            ' Edits apply in order and each rewrites the whole file, so several edits to one file
            ' all take effect. Splitting on commas means a quoted comma in a cell would shift the
            ' later cells.
            For Each e In edits
                Dim lines = File.ReadAllLines(Path.Combine(Dir, e.File))
                Dim cells = lines(e.Row).Split(","c)
                cells(e.Col) = e.Value
                lines(e.Row) = String.Join(",", cells)
                File.WriteAllLines(Path.Combine(Dir, e.File), lines)
            Next
            ' The program is started with the temporary folder as its working directory, so it
            ' reads and writes its CSV files there.
            Dim start As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "SingleTrainSim.dll")) With
                {.WorkingDirectory = Dir, .RedirectStandardOutput = True}
            ' Standard output is read to the end before WaitForExit, so a full pipe cannot stall
            ' the child. A nonzero exit code fails whichever test built this Run.
            Using p = Process.Start(start)
                Out = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Assert.Equal(0, p.ExitCode)
            End Using
        End Sub

        ''' <summary>
        ''' Splits every line, header included, and trims each cell.
        ''' </summary>
        Public Function Rows(name As String) As String()()
            Return File.ReadAllLines(Path.Combine(Dir, name)).Select(Function(l) l.Split(","c).Select(Function(c) c.Trim()).ToArray()).ToArray()
        End Function

        ' The rows below the header of an all-numeric file.
        Public Function Table(name As String) As Double()()
            ' CDbl parses in the current culture, and a blank or text cell throws.
            Return Rows(name).Skip(1).Select(Function(x) x.Select(Function(c) CDbl(c)).ToArray()).ToArray()
        End Function

        ' The numbers of one column below the header.
        Public Function Col(name As String, c As Integer) As Double()
            Return Rows(name).Skip(1).Select(Function(x) CDbl(x(c))).ToArray()
        End Function

        ''' <summary>
        ''' Param(c) reads cell c of the first data row. The tests treat cell 0 as the time step in
        ''' seconds and cell 1 as the distance step in feet, as their arithmetic shows.
        ''' </summary>
        Public Function Param(c As Integer) As Double
            Return CDbl(Rows("ParametersData.csv")(1)(c))
        End Function

        Public Function Locos() As String()()
            ' Units whose type (cell 1) is 8 or below are the locomotives. Summary counts types 9
            ' to 16 instead.
            Return Rows("TrainData.csv").Skip(1).Where(Function(u) CInt(u(1)) <= 8).ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Lazy builds the unedited sample run once, on first use, and shares it among the tests that
    ''' only read its files.
    ''' </summary>
    Private Shared ReadOnly Sample As New Lazy(Of Run)(Function() New Run())

    <Fact>
    Public Sub Summary_NamesTheRunAndBooksTheSampleEnergies()
        Dim r = Sample.Value
        ' The console must print exactly these five lines in this order. Splitting on LF and
        ' trimming drops any CR.
        Assert.Equal({"Beginning Program", "Setting Maximum Speeds", "Simulating", "Creating Outputs", "Finished"},
                     r.Out.Split(vbLf, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()))
        Dim e = r.Rows("EnergyInt.csv")
        Assert.Equal(2, e.Length)
        Assert.Equal(Split("Reg,Tech,trnLen,Hours,Miles,netTon,eTrk,eBus,ebtCur,eDie,eBio,eHyd,eBat,eCat,eRcv", ","), e(0))
        Assert.Equal(15, e(1).Length)
        ' Reg and Tech are copied from the first run spec row.
        Assert.Equal(r.Rows("RunSpecs.csv")(1).Take(2), e(1).Take(2))
        Dim units = r.Rows("TrainData.csv").Skip(1)
        Assert.Equal(units.Count(Function(u) CInt(u(1)) >= 9 AndAlso CInt(u(1)) <= 16), CInt(e(1)(2)))
        ' Miles is the last alignment milepost, and netTon sums cell 3 over every unit.
        Assert.Equal(r.Col("AlignmentData.csv", 0).Last(), CDbl(e(1)(4)))
        Assert.Equal(units.Sum(Function(u) CDbl(u(3))), CDbl(e(1)(5)))
        For Each c In {9, 12, 13, 14} ' eDie, eBat, eCat, eRcv of the diesel, the battery unit, catenary and regeneration
            Assert.NotEqual(0.0, CDbl(e(1)(c)))
        Next
        ' xTime.csv holds a single row: two timestamps, the second no earlier than the first, then
        ' a non-negative number.
        Dim t = Assert.Single(r.Rows("xTime.csv"))
        Assert.Equal(3, t.Length)
        Assert.True(CDate(t(1)) >= CDate(t(0)) AndAlso CDbl(t(2)) >= 0)
    End Sub

    <Fact>
    Public Sub DetailedOutput_WrittenOnlyWithDetOut1()
        Dim r = Sample.Value
        Dim p = r.Rows("Profile.csv"), res = r.Rows("Results.csv")
        Assert.Equal(Split("dVal,mVal,gVal,cVal,cFlg,vLim,vMax,aVal", ","), p(0))
        Assert.All(p, Sub(x) Assert.Equal(8, x.Length))
        ' The profile ends one distance step short of the last milepost in feet. With a last
        ' milepost of 10 and a 100 ft step, the largest dVal is 52,900.
        Assert.Equal(r.Col("AlignmentData.csv", 0).Last() * 5280 - r.Param(1), r.Col("Profile.csv", 0).Max())
        Assert.Equal("Time(min)", res(0)(0))
        Assert.All(res, Sub(x) Assert.Equal(32, x.Length))
        Dim hours = CDbl(r.Rows("EnergyInt.csv")(1)(3))
        ' Results has one row per time step after its header, so a 2-hour run with a 10 s step
        ' gives 720 rows. The last Time(min) equals hours × 60 to three places.
        Assert.Equal(CInt(Math.Round(hours * 3600 / r.Param(0))), res.Length - 1)
        Assert.Equal(hours * 60, CDbl(res.Last()(0)), 3)

        ' Cell 2 of the run spec row is the DetOut flag. At 0, both detailed files are absent and
        ' the summary keeps its header and one row.
        Dim off As New Run(("RunSpecs.csv", 1, 2, "0"))
        Assert.False(File.Exists(Path.Combine(off.Dir, "Profile.csv")))
        Assert.False(File.Exists(Path.Combine(off.Dir, "Results.csv")))
        Assert.Equal(2, off.Rows("EnergyInt.csv").Length)
    End Sub

    <Fact>
    Public Sub Profile_FollowsTheAlignmentRows()
        Dim r = Sample.Value
        Dim a = r.Table("AlignmentData.csv")
        Dim p = r.Table("Profile.csv")
        Dim dd = r.Param(1)
        ' Each alignment row governs the stretch up to the next row's milepost, so the last row is
        ' only an end point.
        For i = 0 To a.Length - 2
            Dim row = a(i), dNxt = a(i + 1)(0) * 5280
            ' A zero limit marks a stop. The profile must hold a point exactly at that milepost
            ' with vLim and vMax both zero.
            If row(1) = 0 Then
                Assert.Contains(p, Function(x) x(0) = row(0) * 5280 AndAlso x(5) = 0 AndAlso x(6) = 0)
                Continue For
            End If
            Dim pts = p.Where(Function(x) x(5) > 0 AndAlso x(0) >= row(0) * 5280 AndAlso x(0) < dNxt).ToArray()
            ' One point per distance step, rounded up. A 0.5 mile segment (2,640 ft) with a 100 ft
            ' step gives 27 points.
            Assert.Equal(Math.Ceiling((dNxt - row(0) * 5280) / dd), pts.Length)
            For Each x In pts
                Assert.Equal(0.0, x(0) Mod dd)
                ' mph converts to ft/s by 88/60 (30 mph becomes 44 ft/s), grade converts from
                ' percent to a fraction, and cFlg is copied from cell 4.
                Assert.Equal(row(1) * 88 / 60, x(5), 3)
                Assert.Equal(row(2) / 100, x(2), 6)
                Assert.Equal(row(4), x(4))
            Next
        Next
    End Sub

    <Fact>
    Public Sub TopSpeeds_HoldTheLowerLimitForTheTrainAndBrakeBeforeLimitsStopsAndTheEnd()
        Dim r = Sample.Value
        Dim a = r.Table("AlignmentData.csv")
        Dim p = r.Table("Profile.csv").Where(Function(x) x(5) > 0).ToArray()
        ' Train length sums cell 5 over every unit, and b is the braking rate from parameter cell
        ' 6.
        Dim dd = r.Param(1), b = r.Param(6), trainLen = r.Col("TrainData.csv", 5).Sum()
        ' vMax never exceeds vLim, allowing a small rounding tolerance.
        Assert.All(p, Sub(x) Assert.True(x(6) <= x(5) + 0.0001))

        ' Sample rows: 2 is the 35 mph curve, 3 raises the limit again, 5 is the stop.
        Dim low = a(2)(1) * 88 / 60, dLow = a(2)(0) * 5280, dUp = a(3)(0) * 5280
        ' After a limit rises, vMax stays at the lower limit until the whole train has passed the
        ' change. The one-step margin keeps the check off the boundary point.
        Assert.All(p.Where(Function(x) x(0) >= dUp AndAlso x(0) < dUp + trainLen - dd), Sub(x) Assert.Equal(low, x(6), 3))
        ' One step beyond that, the top speed is back at the segment's own limit.
        Dim after = p.First(Function(x) x(0) >= dUp + trainLen + dd)
        Assert.Equal(after(5), after(6), 3)

        ' The targets are speeds the train must reach at given distances: the curve's start at its
        ' lower limit, and the stop and the end of the line at zero.
        Dim targets = {(dLow, low), (a(5)(0) * 5280, 0.0), (a.Last()(0) * 5280, 0.0)}
        For Each t In targets
            ' Ten steps before a target, vMax follows v² = vt² + 2·b·d and aVal is -b. With vt 0,
            ' b 1 ft/s² and ten 100 ft steps, vMax is √2000 ≈ 44.7 ft/s.
            Dim x = p.First(Function(q) q(0) = t.Item1 - 10 * dd)
            Assert.Equal(Math.Sqrt(t.Item2 ^ 2 + 2 * b * 10 * dd), x(6), 3)
            Assert.Equal(-b, x(7))
        Next
    End Sub

    <Fact>
    Public Sub Traction_NotchSearchAndPowerLimitedEffortPerLocomotiveType()
        ' Parameter cell 2 set to 6 must make 6 the highest notch in column 7.
        Dim r As New Run(("ParametersData.csv", 1, 2, "6"))
        Dim res = r.Table("Results.csv")
        Dim pct = r.Rows("pctPwr.csv"), eff = r.Rows("EffDcToWh.csv"), kwFac = r.Param(9)
        Assert.Equal(6.0, res.Max(Function(x) x(7)))
        ' Starts at row 1 because each step's speed v comes from the previous row's column 6.
        For k = 1 To res.Length - 1
            Dim n = CInt(res(k)(7)), v = res(k - 1)(6)
            If n = 0 Then Continue For
            Dim pSum = 0.0, teBound = 0.0
            For Each u In r.Locos()
                Dim t = CInt(u(1))
                ' Types 1 and 2 take their power from cell 16. Other types take cell 14 on steps
                ' that draw catenary (column 21 above 0) and cell 15 otherwise.
                Dim pMax = If(t <= 2, u(16), If(res(k)(21) > 0, u(14), u(15)))
                ' pctPwr is indexed by notch row n+1 and a type column. EffDcToWh rows go by tens
                ' of speed, so a v of 34 rounds to 3 and reads row 4.
                Dim pw = CDbl(pMax) * CDbl(pct(n + 1)(t))
                pSum += pw
                ' Each unit's bound is the smaller of cell 12 and power over speed, scaled by
                ' kwFac and efficiency. teTrn must stay within the summed bounds.
                teBound += Math.Min(CDbl(u(12)), pw * kwFac * CDbl(eff(CInt(Math.Round(v / 10)) + 1)(t)) / v)
            Next
            Assert.Equal(pSum, res(k)(16), 1)
            Assert.True(res(k)(9) <= teBound * 1.0001, $"row {k}: teTrn {res(k)(9)} above {teBound}")
        Next
    End Sub

    <Fact>
    Public Sub Braking_RegenerativeThenDynamicThenFriction_RegenerationOnlyWithRbMax()
        Dim r = Sample.Value
        Dim res = r.Table("Results.csv")
        ' rbt and dbt total the locomotives' cells 17 and 18.
        Dim rbt = r.Locos().Sum(Function(u) CDbl(u(17))), dbt = r.Locos().Sum(Function(u) CDbl(u(18)))
        Assert.Contains(res, Function(x) x(13) > 0)
        For Each x In res
            ' Column 12 appears only with column 11 at its full total, and column 13 only with
            ' column 12 at its full total, giving the staged order the test name describes.
            If x(12) > 0 Then Assert.Equal(rbt, x(11), 3)
            If x(13) > 0 Then Assert.Equal(dbt, x(12), 3)
            ' Column 22 is always 0.9 of column 11, to one decimal place.
            Assert.Equal(0.9 * x(11), x(22), 1)
            If x(9) = 0 Then Assert.Equal(0.0, x(15)) ' no track power on a braking or coasting step
        Next

        Dim noRegen As New Run(("TrainData.csv", 2, 17, "0"))
        Assert.All(noRegen.Col("Results.csv", 11), Sub(rb) Assert.Equal(0.0, rb))
        Assert.Equal(0.0, CDbl(noRegen.Rows("EnergyInt.csv")(1)(14)))
    End Sub

    <Fact>
    Public Sub Catenary_DrawnOnlyUnderWireAndIgnoredWithCatFlg0()
        Dim r = Sample.Value
        Dim a = r.Table("AlignmentData.csv")
        Dim res = r.Table("Results.csv")
        Dim dd = r.Param(1)
        ' The step's position is the previous row's distance; it is under wire when an alignment row with cFlg 1 holds it.
        Dim wired = Function(d As Double) Enumerable.Range(0, a.Length - 1).Any(
            Function(i) a(i)(4) = 1 AndAlso d * 5280 >= a(i)(0) * 5280 - dd AndAlso d * 5280 <= a(i + 1)(0) * 5280 + dd)
        Assert.Contains(res, Function(x) x(21) > 0)
        For k = 1 To res.Length - 1
            If res(k)(21) > 0 Then Assert.True(wired(res(k - 1)(1)), $"catenary draw at {res(k - 1)(1)} mi")
        Next

        ' Parameter cell 13 at 0 must zero every profile cFlg, every catenary draw and eCat.
        Dim off As New Run(("ParametersData.csv", 1, 13, "0"))
        Assert.All(off.Col("Profile.csv", 4), Sub(c) Assert.Equal(0.0, c))
        Assert.All(off.Col("Results.csv", 21), Sub(c) Assert.Equal(0.0, c))
        Assert.Equal(0.0, CDbl(off.Rows("EnergyInt.csv")(1)(13)))
    End Sub

    <Fact>
    Public Sub Energy_BookedByLocomotiveType()
        ' A type 2 unit and a type 5 hybrid that charges during the run (rchgPct 0.8) and not after it (rchgFlg 0).
        Dim r As New Run(("TrainData.csv", 1, 1, "2"), ("TrainData.csv", 2, 1, "5"),
                         ("ParametersData.csv", 1, 10, "0.8"), ("ParametersData.csv", 1, 11, "0"))
        Dim e = r.Rows("EnergyInt.csv")(1)
        Assert.Equal(0.0, CDbl(e(9)))    ' eDie: no type 1 or 3
        Assert.True(CDbl(e(10)) > 0)     ' eBio: the type 2 unit
        Assert.True(CDbl(e(11)) > 0)     ' eHyd: the type 5 hybrid's charging
        Assert.Equal(0.0, CDbl(e(12)))   ' eBat: no type 6
    End Sub

    <Fact>
    Public Sub BatteryCharging_StartsBelowRchgPctAndStopsOnlyAtFull()
        Dim r As New Run(("ParametersData.csv", 1, 10, "0.8"))
        ' Column 25 is the battery charge per row, and capacity sums cell 10 over every unit.
        Dim ebt = r.Col("Results.csv", 25), cap = r.Col("TrainData.csv", 10).Sum()
        ' A row shows the charge after the step's charging, at most one step's paMax above where it began.
        Dim stepCharge = r.Locos().Sum(Function(u) CDbl(u(16))) * r.Param(0) / 3600 / 1000
        ' The first row below rchgPct of capacity, plus that one-step margin, shows charging must
        ' have begun.
        Dim low = Array.FindIndex(ebt, Function(x) x < r.Param(10) * cap + stepCharge)
        Assert.True(low >= 0)
        ' From that row the charge must reach capacity. A final value below the maximum then shows
        ' charging stopped.
        Dim full = Array.FindIndex(ebt, low, Function(x) x >= cap)
        Assert.True(full > low, "charging stopped before the battery was full")
        Assert.True(ebt.Last() < ebt.Max(), "charging did not stop at full")
    End Sub

    <Fact>
    Public Sub EndOfRun_RechargeBookedByTypeOrDeficitPricedIntoECat()
        ' e1 is the sample with recharge on; e0 is the same data with rchgFlg (cell 11) set to 0.
        Dim e1 = Sample.Value.Rows("EnergyInt.csv")(1), r0 As New Run(("ParametersData.csv", 1, 11, "0"))
        Dim e0 = r0.Rows("EnergyInt.csv")(1)
        Dim deficit = -CDbl(e1(8)), eff = CDbl(r0.Rows("EffTnkToDc.csv")(9)(6))
        Assert.True(deficit > 0)
        Assert.Equal(e1(8), e0(8))
        ' With rchgFlg 0, ebtCur is unchanged and eCat grows by deficit / eff.
        Assert.Equal(CDbl(e1(13)) + deficit / eff, CDbl(e0(13)), 3)

        ' rchgFlg 1 charges every unit's paMax per step until the start is reached, booking the type 6 share.
        Dim locos = r0.Locos(), tonMi = CDbl(e1(5)) * CDbl(e1(4)) / 10 ^ 6
        Dim paBat = locos.Where(Function(u) u(1) = "6").Sum(Function(u) CDbl(u(16))), paAll = locos.Sum(Function(u) CDbl(u(16)))
        Dim booked = deficit * paBat / paAll / eff, stepFuel = paBat * r0.Param(0) / 3600 / eff / 1000 / tonMi
        ' The type 6 share adds deficit × paBat / paAll / eff to eBat. Because charging runs in
        ' whole steps, it may overshoot by up to one step of those units' charge.
        Assert.InRange(CDbl(e1(12)) - CDbl(e0(12)), booked - 0.001, booked + stepFuel + 0.001)
    End Sub
End Class
