Module TSim_Program
    '
    '****************************************************************
    '          One Dimensional Train Simulation Program
    '****************************************************************
    '
    'Geometry Variables
    '
    'dIdx    Index along route
    'dd      Track increment
    'dCur    Track location
    'dMax    Length of Route
    'dObj    Objective position
    'Dist    #/ft/mile - arrays
    'SpdLim  Speed limits array
    'Grade   Track grade array
    'Route   array
    '
    ' Profile Array
    '
    'dVal   Distance in Feet
    'mVal   Distance in Miles
    'gVal   Grade
    'vLim   Speed Limit
    'vMax   Maximum Speed
    'aVal   Acceleration
    '
    ' Time Variables
    '
    'tCur
    'tMax
    'tIdx
    'tInc
    'nTimr
    '
    '
    'Unit Specifications
    '
    'wNet    Net Weight (tons)
    'wGrs    Gross Weight (tons)
    'length  Unit lnegth (ft)
    'nAxle   # of Axles
    'rCur    Road Resistance (tons)
    '
    'Initial Conditions
    '
    'ebtInit        Initial Energy Storage
    '
    'Model Parameters
    '
    'aMax   Maximum engine acceleration
    'bMax   Maximum engine deceleration (brake)
    'gVal   Force equivalent of 1% grade ton lbs
    'muMax  Wheel to rail adhesion coefficent
    'hpFac  HP to kw Factor
    'kwFac  Kw to ft2/s3 Factor
    '
    ' Control Variables
    '
    'vCur   Train Speed
    'vMax    Maximum Speed ft/s
    'aObj   Objective Acceleration
    'acurr   Current Acceleration
    'vidx    Speed Increment (10 ft/s)
    'jCur    Idx
    'notch   Throttle Notch Setting
    'maxNtch Maximum # of notches on throttle
    'dtNtch Time to update Notch Setting

    ' Power Variables
    '
    'Weff    Effective (axle) weight
    'Pw_Gros  Gross Power
    'Pw_mech  Mechanical Power
    'Pw_elec  Electrical Power
    'Pwtrack  at track
    'Pwfuel   in fuel
    'pbuttery in battery
    'pwcatery in overhead
    'hbattery in res. units
    'EffWh2m2  Catenary to wheel conversion
    'Effml2Wh  Mechanical to electrical conversion
    'EffTnk2Dc  Fuel efficiency factor
    'EffDc2Wh  Diesel gen efficiency factor
    'pctPwr Table

    Dim EI(12) As Single
    Dim PctPwr(8, 8) As Single
    Dim EffDc2Wh(11, 8) As Single
    Dim EffTnk2Dc(8, 8) As Single
    Dim BegTime As String
    Dim EndTime As String
    Dim MyDateTime As Double
    Dim ExTime As Double

    Private Structure RouteRecord
        Dim Dist As Single
        Dim SpdLim As Single
        Dim Grade As Single
        Dim DoC As Single
        Dim cFlg As Integer
        Dim Elev As Single
    End Structure

    Private Structure ProfRecord
        Dim dVal As Single 'distance in feet
        Dim mVal As Single 'distance in miles
        Dim gVal As Single 'grade in %
        Dim cVal As Single 'degree of curvature
        Dim cFlg As Integer
        Dim vLim As Single
        Dim vMax As Single
        Dim aVal As Single 'acceleration available
    End Structure

    Private Structure TrainDataRecord
        Dim uType As Integer
        Dim wNet As Single
        Dim wGros As Single
        Dim length As Single
        Dim nAxle As Integer
        Dim aVal As Single
        Dim bVal As Single
        Dim cVal As Single
        Dim eMax As Single
        Dim eInit As Single
        Dim teMax As Single
        Dim ptMax As Single
        Dim pcMax As Single
        Dim pbMax As Single
        Dim paMax As Single
        Dim rbMax As Single
        Dim dbMax As Single
    End Structure

    Private Structure UnitRecord
        Dim uType As Integer
        Dim wNet As Single
        Dim wGros As Single
        Dim length As Single
        Dim nAxle As Integer
        Dim aVal As Single
        Dim bVal As Single
        Dim cVal As Single
        Dim teMax As Single
        Dim ptMax As Single
        Dim pcMax As Single
        Dim pbMax As Single
        Dim paMax As Single
        Dim rbMax As Single
        Dim dbMax As Single
        Dim loc As Single
        Dim spd As Single
        Dim dbfCur As Single
        Dim rCur As Single
        Dim teCur As Single
        Dim pCur As Single

    End Structure

    Private Structure ResultsRecord
        Dim tMin As Single 'Time(min)
        Dim dMile As Single 'Dist(mi)
        Dim gVal As Single 'Grade(%)
        Dim cVal As Single 'degree of curve
        Dim vLim As Single 'speed limit(ft/s)
        Dim vMax As Single 'track curve(ft/s)
        Dim vCur As Single
        Dim notch As Integer 'throttle notch 1-8
        Dim aCur As Single
        Dim teTrn As Single
        Dim dbfMax As Single
        Dim rbCur As Single
        Dim dbCur As Single
        Dim fbCur As Single
        Dim rTrn As Single
        Dim pTrk As Single
        Dim pBus As Single
        Dim pDie As Single
        Dim pBio As Single
        Dim pCat As Single
        Dim pBat As Single
        Dim pHyd As Single
        Dim pRcvr As Single
        Dim eTrk As Single
        Dim eBus As Single
        Dim ebtCur As Single
        Dim eDie As Single
        Dim eBio As Single
        Dim eHyd As Single
        Dim eBat As Single
        Dim eCat As Single
        Dim eRcv As Single
    End Structure

    Dim Route() As RouteRecord
    Dim Prof() As ProfRecord
    Dim TrainData() As TrainDataRecord
    Dim Unit() As UnitRecord
    Private Results() As ResultsRecord
    Private nUnit As Integer
    Private TotLen As Single
    Private TotNet As Single
    Private TotGros As Single
    Private nSeg As Integer
    Private dRte As Single
    Private nProf As Long
    Private Dist As Single
    Private TotDist As Single
    Private gResFac As Single
    Private bMax As Single
    Private gVal As Single
    Private muMax As Single
    Private hpFac As Single
    Private kwFac As Single
    Private dd As Single
    Private dtNom As Single
    Private nLoco As Integer
    Private nrbu As Integer
    Private uLoco() As Integer

    'Sim Variables
    '
    Private dCur As Single
    Private dNxt As Single
    Private dMax As Single
    Private jCur As Long
    Private tCur As Single
    Private tMax As Single
    Private dt As Single
    Private tetMax As Single
    Private rbtMax As Single
    Private dbtMax As Single

    'Battery Variables
    '
    Private ebtCur As Single
    Private ebtMax As Single
    Private ebtInit As Single
    '
    'Energy Accumulators
    '
    Private eRcv As Single
    Private eCat As Single
    Private eDie As Single
    Private eBio As Single
    Private eTrk As Single
    Private eBus As Single
    Private eHyd As Single
    Private eBat As Single
    Private eAux As Single
    Private chgFlag As Integer
    Private rchgPct As Single

    '
    'Util Variables
    '
    Private vCur As Single
    Private vIdx As Integer
    Private vLim As Single
    Private vMax As Single
    Private vmNxt As Single
    Private dbfMax As Single
    Private rTrn As Single
    Private bCur As Single
    Private aMax As Single
    Private aObj As Single
    Private aCur As Single
    Private notch As Integer
    Private maxNtch As Integer
    Private dtNtch As Single
    Private nTimr As Single
    Private teTrn As Single
    Private teObj As Single
    Private teNet As Single
    Private pTrk As Single
    Private pBus As Single
    Private pDie As Single
    Private pBio As Single
    Private pCat As Single
    Private pBat As Single
    Private pHyd As Single
    Private pRcv As Single
    Private pAux As Single
    Private pTot As Single
    Private rbCur As Single
    Private dbCur As Single
    Private fbCur As Single
    Private pRcvr As Single
    Private rchgFlg As Integer
    Private CatFlg As Integer
    Private Reg As String
    Private Tech As String
    Private TrnLen As Integer
    Private DetOut As Integer
    Private NetTonMi As Single
    Private GrosTonMi As Single
    Private kMax As Long
    Private Params As Object
    Private RunSpecs As Object
    Private Profile As Object
    '
    Sub Main()
        BegTime = Now()
        ExTime = Now.ToOADate
        Console.WriteLine("Beginning Program")
        Initialize()
        Console.WriteLine("Setting Maximum Speeds")
        SetMaxSpeeds()
        Console.WriteLine("Simulating")
        Simulate()
        Console.WriteLine("Creating Outputs")
        Finalize()
        Console.WriteLine("Finished")
        EndTime = Now()
        ' OLE date difference in days converted to seconds.
        ExTime = (Now().ToOADate - ExTime) * 24 * 3600
        FileOpen(2, "xTime.csv", OpenMode.Output)
        PrintLine(2, BegTime & ",", EndTime & ",", ExTime)
        FileClose(2)
    End Sub


    Sub Initialize()
        Dim uFac As Integer
        Dim rFac As Integer
        Dim Delims() As String = {","}
        Dim Val1 As Single
        Dim Val2 As Single
        Dim temp As String
        Dim idx As Long
        Dim idxz As Long
        Dim idxs As Long
        Dim grdNxt As Single
        Dim cdNxt As Single
        Dim cfNxt As Integer
        Dim Profile As Object

        FileOpen(1, "RunSpecs.csv", OpenMode.Input)
        temp = LineInput(1)
        ' Only the first data row after the header is read.
        temp = LineInput(1)
        RunSpecs = Split(temp, ",")
        Reg = RunSpecs(0)
        Tech = RunSpecs(1)
        DetOut = RunSpecs(2)
        FileClose(1)

        FileOpen(1, "ParametersData.csv", OpenMode.Input)
        '
        temp = LineInput(1)
        temp = LineInput(1)
        Params = Split(temp, ",")
        dtNom = Params(0)
        dd = Params(1)
        maxNtch = Params(2)
        dtNtch = Params(3)
        muMax = Params(4)
        gVal = Params(5)
        ' The deceleration is read as positive and stored negative. Every later use of bMax relies
        ' on that sign.
        bMax = -Params(6)
        gResFac = Params(7)
        hpFac = Params(8)
        kwFac = Params(9)
        rchgPct = Params(10)
        rchgFlg = Params(11)
        aMax = Params(12)
        CatFlg = Params(13)
        FileClose(1)

        ' Read Alignment from Profile File
        '
        FileOpen(1, "AlignmentData.csv", OpenMode.Input)
        '
        temp = LineInput(1)
        '
        idx = 0
        Do While Not EOF(1)
            'Read Data
            temp = LineInput(1)
            idx += 1
            ReDim Preserve Route(idx)
            Profile = Split(temp, ",")
            Route(idx).Dist = Profile(0)          'Dist from Current to Next(mi)
            Route(idx).SpdLim = Profile(1)          'Speed Limit ft/s
            Route(idx).Grade = Profile(2)         'Grade (%)
            Route(idx).DoC = Profile(3)
            Route(idx).cFlg = Profile(4)
        Loop
        '
        FileClose(1)
        '
        nSeg = idx
        ' Dist is used as a cumulative position in miles, so the last row gives the route length.
        dMax = Route(nSeg).Dist * 5280
        ' Ten spare slots past the dd grid. For example, 52800 ft at dd 10 gives 5290.
        nProf = dMax / dd + 10
        ReDim Prof(nProf)
        '
        tMax = (dMax / 5280) / 10 * 3600
        ReDim Results(tMax)
        '
        ' Create Profile Array from Route Data  idx is the index of the
        ' profile array 
        '
        idx = 0
        dCur = 0
        idxz = nSeg - 1
        idxs = 1
        ' The last route row only supplies the end position. Its limit and grade are never used.
        Do While idxs <= idxz
            ' Speed limit is converted as mph to ft/s. For example, 60 gives 88.
            vLim = Route(idxs).SpdLim * (88 / 60)
            grdNxt = Route(idxs).Grade / 100.0
            cdNxt = Route(idxs).DoC
            cfNxt = Route(idxs).cFlg

            ' A zero-limit row adds one point at the current position without advancing dCur, so
            ' the next row's points start at the same place.
            If vLim = 0 Then
                idx = idx + 1
                Prof(idx).dVal = dCur
                Prof(idx).mVal = Math.Round(dCur / 5280.0, 2)
                Prof(idx).gVal = grdNxt
                Prof(idx).cVal = cdNxt
                If CatFlg > 0 Then Prof(idx).cFlg = cfNxt Else Prof(idx).cFlg = 0
                Prof(idx).vLim = 0
                Prof(idx).vMax = 0
                Prof(idx).aVal = 0
            Else
                ' Save Data at the current position until the train reaches the next
                ' segment 
                dNxt = Route(idxs + 1).Dist * 5280.0
                ' Points lie on a dd grid carried across rows. The last point of a row can sit up
                ' to dd short of dNxt.
                Do While dCur < dNxt
                    idx = idx + 1
                    Prof(idx).dVal = dCur
                    Prof(idx).mVal = Math.Round(dCur / 5280.0, 2)
                    Prof(idx).gVal = grdNxt
                    Prof(idx).cVal = cdNxt
                    If CatFlg > 0 Then Prof(idx).cFlg = cfNxt Else Prof(idx).cFlg = 0
                    Prof(idx).vLim = vLim
                    Prof(idx).vMax = vLim
                    Prof(idx).aVal = 0
                    dCur = dCur + dd
                Loop
            End If
            idxs = idxs + 1
        Loop
        '              
        FileOpen(1, "pctPwr.csv", OpenMode.Input)

        temp = LineInput(1)
        '
        idx = 0
        Do While Not EOF(1)
            'Read Data
            temp = LineInput(1)
            '
            Profile = Split(temp, ",")
            For idxs = 1 To 8
                ' Store Data in PctPwr array
                PctPwr(idx, idxs) = Profile(idxs)
            Next
            idx = idx + 1

        Loop
        '
        FileClose(1)

        FileOpen(1, "EffDcToWh.csv", OpenMode.Input)

        temp = LineInput(1)
        idx = 0
        '
        Do While Not EOF(1)
            'Read Data
            temp = LineInput(1)
            '
            Profile = Split(temp, ",")
            For idxs = 1 To 8
                ' Store Data in EffDc2Wh array
                EffDc2Wh(idx, idxs) = Profile(idxs)
            Next
            idx = idx + 1

        Loop
        '
        FileClose(1)

        FileOpen(1, "EffTnkToDc.csv", OpenMode.Input)

        temp = LineInput(1)
        idx = 0
        '
        Do While Not EOF(1)
            'Read Data
            temp = LineInput(1)
            '
            Profile = Split(temp, ",")
            For idxs = 1 To 8
                ' Store Data in EffTnk2Dc array
                EffTnk2Dc(idx, idxs) = Profile(idxs)
            Next
            idx = idx + 1

        Loop
        '
        FileClose(1)

        'Initialize Variables

        For idxs = 1 To 12
            EI(idxs) = 0
        Next

        NetTonMi = 0
        GrosTonMi = 0
        TotLen = 0
        TotNet = 0
        TotGros = 0
        tetMax = 0
        rbtMax = 0
        dbtMax = 0
        nLoco = 0
        nrbu = 0
        ebtMax = 0
        ebtCur = 0
        '
        FileOpen(1, "TrainData.csv", OpenMode.Input)
        '
        temp = LineInput(1)
        '
        idx = 0
        '
        Do While Not EOF(1)
            'Read Data
            temp = LineInput(1)
            idx = idx + 1
            ReDim Preserve Unit(idx)
            Profile = Split(temp, ",")
            Unit(idx).uType = Profile(1)
            '
            Unit(idx).wNet = Profile(3) * 2 'convert from short ton to lgt ton        
            Unit(idx).wGros = Profile(4) * 2
            Unit(idx).length = Profile(5)
            Unit(idx).nAxle = Profile(6)
            Unit(idx).aVal = Profile(7)
            Unit(idx).bVal = Profile(8) / 1000    'Rescale to 5280 ft/mi
            Unit(idx).cVal = Profile(9) / 1000
            Unit(idx).teMax = Profile(12)        'MaxTractiveEffort
            Unit(idx).ptMax = Profile(13)       'MaxPoutputtrack
            Unit(idx).pcMax = Profile(14)
            Unit(idx).pbMax = Profile(15)
            Unit(idx).paMax = Profile(16)
            Unit(idx).rbMax = Profile(17)
            Unit(idx).dbMax = Profile(18)

            Unit(idx).teCur = 0
            Unit(idx).pCur = 0
            Unit(idx).loc = 0
            Unit(idx).spd = 0

            TotNet = TotNet + Unit(idx).wNet
            TotGros = TotGros + Unit(idx).wGros
            TotLen = TotLen + Unit(idx).length

            ' Train vs Unit

            uFac = Unit(idx).uType

            ' Types 9 to 16 are counted into TrnLen. It is never reset here, so Initialize must
            ' run only once.
            If uFac > 8 And uFac < 17 Then TrnLen = TrnLen + 1

            ' Types 1 to 8 are locomotives. Only they add to uLoco, battery capacity and the
            ' tractive and braking totals.
            If Unit(idx).uType <= 8 Then
                nLoco = nLoco + 1
                ReDim Preserve uLoco(nLoco)
                uLoco(nLoco) = idx
                rFac = Unit(idx).uType
                ' Battery capacity and starting charge are scaled by 1000 to match the energy
                ' units used in the sim loop.
                Val1 = Profile(10) * 1000      'Ebatmax
                Val2 = Profile(11) * 1000     'EbatInit

                ebtCur = ebtCur + Val2
                ebtMax = ebtMax + Val1

                tetMax = tetMax + Unit(idx).teMax

                If Unit(idx).rbMax > 0 Then nrbu = nrbu + 1
                rbtMax = rbtMax + Unit(idx).rbMax
                dbtMax = dbtMax + Unit(idx).dbMax

            End If

            ebtInit = ebtCur

        Loop

        nUnit = idx
        ebtInit = ebtCur
        ' Million net ton-miles, with the doubling undone. For example, a stored 20000 over 100
        ' miles gives 1.0.
        NetTonMi = TotNet / 2 / 10 ^ 6 * (dMax / 5280.0)
        GrosTonMi = TotGros / 2 / 10 ^ 6 * (dMax / 5280.0)

    End Sub


    Sub SetMaxSpeeds()

        ' progam that sets variable top speeds for given acceleration
        Dim idx As Long
        Dim jdx As Long
        Dim chkVal As Single
        Dim vStart As Single

        chkVal = 0
        jdx = 0

        For idx = 1 To nProf

            ' Forward pass: once a positive limit is seen, later points with a higher limit are
            ' held at that limit until TotLen feet past the point where it was set, so the whole
            ' train clears a restriction before speeding up. With TotLen 6000 and dd 10 that is
            ' 600 points. Points with a zero limit neither hold nor reset chkVal.
            If chkVal > 0 And chkVal < Prof(idx).vMax And (idx - jdx) * dd < TotLen Then
                Prof(idx).vMax = chkVal
            Else
                If Prof(idx).vMax > 0 Then
                    chkVal = Prof(idx).vMax
                    jdx = idx
                End If
            End If
        Next
        'Set Maximum Speed to Terminal Speed Limit
        Prof(nProf).vMax = Prof(nProf).vLim
        'Recalibrate other points to achime terminal speed limit
        For idx = nProf - 1 To 1 Step -1
            vStart = Prof(idx + 1).vMax
            ' Calculate the speed possible given that the acceleration is constant for
            ' any two speed limits
            chkVal = vStart ^ 2 - 2 * dd * bMax
            ' Backward pass on a constant braking curve: v(i) = sqrt(v(i+1)^2 - 2*dd*bMax). bMax
            ' is negative, so the term adds. With v(i+1) = 0, dd = 10 and bMax = -1, v(i) =
            ' sqrt(20), about 4.47 ft/s.
            chkVal = chkVal ^ 0.5
            ' save the lower speed for the segment       
            If chkVal < Prof(idx).vMax Then
                Prof(idx).vMax = chkVal
                ' aVal marks the points where the braking curve, not the posted limit, sets vMax.
                Prof(idx).aVal = bMax
            End If
        Next
    End Sub

    Sub Simulate()

        '
        ' Variables/Indicies
        '
        Dim kdx As Long = 0
        Dim uLoc As Integer
        Dim uType As Integer
        Dim bpct As Single
        Dim pdct As Single
        Dim uEin As Single
        Dim uPtrn As Single
        Dim teMax As Single
        Dim jdx As Integer
        Dim pBrk As Single
        Dim phold As Single
        Dim thFlag As Integer
        Dim ccFlag As Integer
        Dim eDsl As Single
        Dim dGap As Single

        dt = dtNom

        '  
        ' Initialize Variables
        '
        dCur = 0
        tCur = 0
        vCur = 0
        teTrn = 0
        notch = 0
        nTimr = 0
        chgFlag = 0
        eTrk = 0
        eBus = 0
        eDie = 0
        eBio = 0
        eCat = 0
        eBat = 0
        eHyd = 0
        eRcv = 0

        jCur = 1
        thFlag = 0

        '
        ' finish initialization of EBTMax and loop over route to generate values
        'of training units that change with loco
        '
        ' MaxLengthLoop
        '
        Do While dCur <= dMax
            ' If dCur is beyond the start of the next profile segment increment the index.
            Do Until Prof(jCur).vMax > 0 And dCur >= Prof(jCur).dVal And dCur <= Prof(jCur + 1).dVal
                jCur = jCur + 1

                If Not jCur < UBound(Prof) Then
                    thFlag = 1
                    Exit Do
                End If
            Loop
            'End of Profile
            If thFlag >= 1 Then Exit Do
            ' End of Profile
            '
            ' Energy Management Section
            '
            ' The following section determines power level and form from the
            ' propulsion portion of the model
            ' Initialize ubt values
            '
            pBus = 0
            pDie = 0
            pBio = 0
            pBat = 0
            pCat = 0
            pHyd = 0
            pRcv = 0
            pTot = 0
            pRcvr = 0
            pTrk = 0

            aCur = 0
            teTrn = 0
            phold = 0
            teNet = 0
            pBrk = 0
            rbCur = 0
            dbCur = 0
            fbCur = 0
            '
            'Main Reference to Initialize Variables
            '
            GetStatus()
            '
            vIdx = Math.Round(vCur / 10, 0)
            ' Modified 071615  from VBA code Calculate objective velocity
            '
            ccFlag = Prof(jCur).cFlg
            vMax = Prof(jCur + 1).vMax
            dNxt = Prof(jCur + 1).dVal
            dGap = max(0, dNxt - dCur)

            ' Set Up Maximum Acceleration Ang capable of deccelerating to meet next limit
            '       
            aObj = (vMax ^ 2 - vCur ^ 2) / (2 * dGap + 1)
            If aObj > aMax Then aObj = aMax
            ' bMax is negative, so this lets the target braking run up to 20% beyond bMax.
            If aObj < 1.2 * bMax Then aObj = 1.2 * bMax

            ' Tractive effort needed for aObj plus current resistance. It inverts the aCur = teNet
            ' / TotGros * gVal step below, so rTrn must come from GetStatus on this pass.
            teObj = TotGros * (aObj / gVal) + rTrn

            phold = teTrn

            If teObj > 0 Then
                ' Notch search starts from last step's notch and moves one notch per pass. It
                ' stops when teObj lies above the previous notch's effort and at or below this
                ' one's, or when it hits notch 0 or maxNtch.
                Do
                    '
                    ' TThe following section asigns tractive effort to each of the
                    ' locomotives and power units in the consist      '
                    teTrn = 0
                    'Loop over UType vs. unit to match the respective rows of the percent power array
                    ' for each of the units in the consist

                    For jdx = 1 To UBound(uLoco)
                        uLoc = uLoco(jdx)
                        uType = Unit(uLoc).uType
                        teMax = Unit(uLoc).teMax
                        uPtrn = 0
                        bpct = PctPwr(notch, uType)         ' % of max power at current notch
                        ' Rows of EffDc2Wh are 10 ft/s speed bands, so vIdx must stay within 0 to
                        ' 11. For example, 44 ft/s gives row 4.
                        pdct = EffDc2Wh(vIdx, uType)        'Elect Gen to battery or DC charge eff.

                        ' Calculate power 
                        If uType <= 2 Then
                            uPtrn = Unit(uLoc).paMax * bpct
                        Else
                            If ccFlag = 1 Then
                                uPtrn = Unit(uLoc).pcMax * bpct
                            Else
                                uPtrn = Unit(uLoc).pbMax * bpct
                            End If
                        End If
                        ' Calculate Tractive effort
                        If vCur > 0 Then
                            ' Power-limited effort F = P * kwFac * eff / v, capped at the unit's
                            ' teMax. At zero speed only teMax applies.
                            uEin = uPtrn * kwFac * pdct / vCur
                            'DC Elect Pwr
                            If uEin < teMax Then
                                teMax = uEin
                            End If
                        End If
                        'Write te an pwr for unit
                        Unit(uLoc).teCur = teMax
                        Unit(uLoc).pCur = uPtrn
                        'sum teMax
                        teTrn = teTrn + teMax
                    Next jdx
                    ' Calculate throttle notch setting
                    If teObj <= teTrn And teObj > phold Then
                        teTrn = teObj
                        Exit Do
                    Else
                        If teObj > teTrn Then
                            If notch < maxNtch Then
                                phold = teTrn
                                notch = notch + 1
                            Else
                                Exit Do
                            End If
                        Else
                            If teObj < teTrn Then
                                If notch > 0 Then
                                    phold = teTrn
                                    notch = notch - 1
                                Else
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                Loop

            Else

                ' Calculate Regenerative Braking Power
                pBrk = -(teObj * vCur) / kwFac

                teTrn = 0
                notch = 0
                rbCur = 0
                dbCur = 0
                fbCur = 0
                For jdx = 1 To UBound(uLoco)
                    uLoc = uLoco(jdx)
                    Unit(uLoc).pCur = 0
                Next

                ' First check RB
                If pBrk > 0 Then
                    If rbtMax > 0 Then
                        If pBrk > rbtMax Then
                            rbCur = rbtMax
                        Else
                            rbCur = pBrk
                        End If
                        pBrk = max(pBrk - rbCur, 0)            ' Just RB

                    End If
                End If

                ' Then check DB
                '

                If pBrk > 0 Then
                    If dbtMax > 0 Then
                        If pBrk > dbtMax Then
                            dbCur = dbtMax
                        Else
                            dbCur = pBrk
                        End If

                        pBrk = max(pBrk - dbCur, 0)        ' If DB exist reduce said DB
                    End If
                End If

                ' Calculate Friction Brake Value=====================

                If pBrk > 0 Then
                    fbCur = pBrk
                Else
                    fbCur = 0

                End If

                pBrk = 0
                teTrn = 0
                notch = 0
                'Stop calculating force due to braking
                ' RB and DB master controls done.

            End If

            '===================================================
            '   Calculate Force Require to meet speed Limit
            '===================================================

            If vCur >= vMax Then
                aCur = (vMax ^ 2 - vCur ^ 2) / (2 * dGap + 1)
                If aCur < 1.2 * bMax Then aCur = 1.2 * bMax
            Else
                'Find Net Force ( Found by G X TOTON for 1% grade)
                teNet = teTrn - rTrn

                aCur = teNet / TotGros * gVal
                If aCur > aMax Then aCur = aMax
            End If

            ' Battery Management Section
            '
            ' Calculate battery energy consumption to power each unit
            ' of the consist based on its respective power setting.

            For jdx = 1 To nLoco
                uLoc = uLoco(jdx)
                uType = Unit(uLoc).uType
                uPtrn = Unit(uLoc).pCur
                ' Extract efficiency factor from efficiency matrix
                If uType = 1 Then
                    pdct = EffTnk2Dc(notch, uType)
                    ' Fue efficiency factor
                    eDsl = uPtrn / pdct * dt / 3600.0
                    pDie = pDie + uPtrn
                    eDie = eDie + eDsl
                Else
                    If uType = 2 Then
                        pdct = EffTnk2Dc(notch, uType)
                        eDsl = uPtrn / pdct * dt / 3600.0
                        pBio = pBio + uPtrn
                        eBio = eBio + eDsl
                    Else
                        If ccFlag = 1 Then
                            pCat = pCat + uPtrn
                            pdct = EffTnk2Dc(notch, 6)
                            eDsl = uPtrn / pdct * dt / 3600.0
                            eCat = eCat + eDsl
                        Else
                            ' Units other than types 1 and 2 off catenary draw from the battery at
                            ' the notch efficiency in column 6. Only type 6 is booked to eBat, but
                            ' every such unit lowers ebtCur.
                            pdct = EffTnk2Dc(notch, 6)
                            eDsl = uPtrn / pdct * dt / 3600.0
                            If uType = 6 Then
                                pBat = pBat + uPtrn
                                eBat = eBat + eDsl
                            End If

                            ebtCur = ebtCur - eDsl
                        End If
                    End If
                End If
            Next

            ' Charging has hysteresis: it starts when the battery falls below rchgPct of capacity
            ' and stops only at full. With ebtMax 5000 kWh and rchgPct 0.2, it starts below 1000
            ' and runs to 5000.
            If ebtCur < rchgPct * ebtMax Then chgFlag = 1
            If ebtCur >= ebtMax Then chgFlag = 0

            ' Add Recharge to btCurr based on rchgpct and # Non Hyb
            ' Check for recharging of batteries based on uPsc on
            ' subsequent pass through section.

            If chgFlag >= 1 Then

                For jdx = 1 To nLoco
                    uLoc = uLoco(jdx)
                    uType = Unit(uLoc).uType
                    pAux = Unit(uLoc).paMax
                    ' Each locomotive adds paMax for this step to the battery. The fuel it costs
                    ' is booked at the notch 8 efficiency for that unit's type. Types 3, 4 and 5
                    ' go to diesel, bio and hydrogen. Other types charge without any fuel booked.
                    ebtCur = ebtCur + pAux * dt / 3600.0
                    pdct = EffTnk2Dc(8, uType)
                    eAux = pAux * dt / pdct / 3600.0
                    If Unit(uLoc).uType = 3 Then
                        pDie = pDie + pAux
                        eDie = eDie + eAux

                    ElseIf Unit(uLoc).uType = 4 Then
                        pBio = pBio + pAux
                        eBio = eBio + eAux

                    ElseIf Unit(uLoc).uType = 5 Then
                        pHyd = pHyd + pAux
                        eHyd = eHyd + eAux
                    End If

                Next

            End If



            ' Calculate qnd Accumulate Energy from Regenerative Braking
            '
            If rbCur > 0 Then
                ' 90% of the regenerative braking power is returned to the battery. No cap at
                ' ebtMax is applied here.
                pRcvr = rbCur * 0.9
                eRcv = eRcv + pRcvr * dt / 3600.0
                ebtCur = ebtCur + pRcvr * dt / 3600.0
            End If

            ' Calculate and Accumulate Energy Track
            If teTrn > 0 Then
                pTrk = teTrn * vCur / kwFac
                eTrk = eTrk + pTrk * dt / 3600.0

            End If

            pBus = 0
            For jdx = 1 To nLoco
                uLoc = uLoco(jdx)
                pBus = pBus + (Unit(uLoc).pCur)
            Next

            eBus = eBus + pBus * dt / 3600.0
            '
            '***** Train Motion Section *****
            '
            '
            ' Calculate New Speed (vnew), Update Distance (dCurr),
            ' Time(tCurr)variables used to determine the propulsion force
            ' the engines need to deliver in order to accelerate or maintain
            ' velocity. The energy consumed is used to determine  battery
            ' consumption during the next pass.
            '
            'Calculate new Speed and acceleration. aCurr s held stant provided
            ' the increment(dt) is fixed and short relative to the time neede
            ' to bring a train to steady state speed.

            vCur = vCur + aCur * dt
            ' Speed is floored at 1 ft/s, so the train keeps moving. After the first step the vCur
            ' > 0 test before the power-limited effort always holds.
            If vCur < 1 Then vCur = 1
            If vCur < 0 Then vCur = 0 : aCur = 0

            ' Distance uses the updated speed, not the average over the step.
            dCur = dCur + vCur * dt

            tCur = tCur + dt

            nTimr = nTimr - dt
            If nTimr <= 0 Then nTimr = 0
            '
            ' Update Status Variables(Unit Locations and Speeds)
            ' Used to Compute Current Resistance Next Pass
            '
            UpdateStatus()
            '
            ' Save Results for Subsequent Output
            '
            kdx = kdx + 1
            Results(kdx).tMin = tCur / 60.0
            Results(kdx).dMile = dCur / 5280.0
            Results(kdx).gVal = Prof(jCur).gVal * 100.0
            Results(kdx).cVal = Prof(jCur).cVal
            Results(kdx).vLim = Prof(jCur).vLim
            Results(kdx).vMax = Prof(jCur).vMax
            Results(kdx).vCur = vCur
            Results(kdx).notch = notch
            Results(kdx).aCur = aCur
            Results(kdx).teTrn = teTrn
            Results(kdx).dbfMax = dbfMax
            Results(kdx).rbCur = rbCur
            Results(kdx).dbCur = dbCur
            Results(kdx).fbCur = fbCur
            Results(kdx).rTrn = rTrn
            Results(kdx).pBus = pBus
            Results(kdx).pTrk = pTrk
            Results(kdx).pDie = pDie
            Results(kdx).pBio = pBio
            Results(kdx).pCat = pCat
            Results(kdx).pBat = pBat
            Results(kdx).pHyd = pHyd
            Results(kdx).pRcvr = pRcvr
            Results(kdx).eTrk = eTrk / 1000.0    ' eTrk Accumulated
            Results(kdx).eBus = eBus / 1000.0
            Results(kdx).ebtCur = ebtCur / 1000.0  'ebtCur
            Results(kdx).eDie = eDie / 1000.0    ' eDie Accumulated
            Results(kdx).eBio = eBio / 1000.0    ' eBio Accumulated
            Results(kdx).eHyd = eHyd / 1000.0
            Results(kdx).eBat = eBat / 1000.0    ' eBat Accumulated
            Results(kdx).eCat = eCat / 1000.0    ' eCat Accumulated
            Results(kdx).eRcv = eRcv / 1000.0    ' eRcv Accumulated


            ' Exit Loop When Speed Goes to Zero at a Stop Signal
            '
            ' Exit Loop When Maximum Time is Reached
            '
            If notch >= 8 And vCur <= 0 Or tCur >= tMax Then
                Exit Do
            End If

        Loop

        kMax = kdx

    End Sub

    Sub GetStatus()
        ' This routine updates the status variables of the trains
        ' Can be changed to update location if train in connected consist
        Dim idx As Integer
        Dim idxz As Long
        Dim jdx As Long
        Dim uType As Integer
        Dim aVal As Single
        Dim bVal As Single
        Dim cVal As Single
        Dim dReal As Single
        Dim wGros As Single
        Dim fa As Single
        Dim fb As Single
        Dim fc As Single
        Dim idxs As Integer
        Dim vMph As Single
        Dim grd As Single
        Dim nAxle As Integer
        Dim cd As Single
        Dim result As Object

        idx = jCur
        rTrn = 0
        ' Converts ft/s to miles per hour. For example, 88 ft/s gives 60.
        vMph = vCur * 60 / 88
        For idxs = 1 To nUnit
            uType = Unit(idxs).uType
            wGros = Unit(idxs).wGros
            aVal = Unit(idxs).aVal
            bVal = Unit(idxs).bVal
            cVal = Unit(idxs).cVal
            nAxle = Unit(idxs).nAxle
            dReal = Unit(idxs).loc
            'Find Proper Profile Index
            idxz = nProf - 1
            ' Find Unit Location Along Profile
            For jdx = idx To idxz
                If Prof(jdx).dVal <= dReal And Prof(jdx + 1).dVal >= dReal Then
                    idx = jdx
                    Exit For
                End If
            Next
            ' Update Unit status Terms

            grd = Prof(idx).gVal
            cd = Prof(idx).cVal
            ' Resistance per ton from axle load, speed and the unit's a, b and c terms. The next
            ' line scales it by wGros / 2, which undoes the doubling applied to weights at input.
            fa = 1.3 + (29 / (wGros / nAxle)) + (bVal * vMph) + ((aVal * cVal * vMph ^ 2) / wGros)
            fa = fa * (wGros / 2) / 1000       '(Sometimes loc is less than zero)
            ' Grade is held as a fraction, so this is weight times slope.
            fb = wGros * grd
            fc = Math.Abs(cd) * gResFac * wGros
            result = fa + fb + fc
            Unit(idxs).rCur = result
            rTrn = rTrn + result

        Next

    End Sub

    Sub UpdateStatus()

        Dim uType As Integer
        Dim uLoc As Single 'unit location status vector
        Dim uLen As Single 'unit length
        Dim idxs As Integer
        Dim dbfSum As Single
        Dim dTemp As Single

        uLoc = 0
        dbfSum = 0
        dbfMax = 0

        For idxs = 1 To nUnit

            uType = Unit(idxs).uType
            uLen = Unit(idxs).length

            uLoc = uLoc + uLen
            ' Midpoint of each unit. Units are laid out from dCur in file order, and the position
            ' is clamped at zero.
            dTemp = dCur + uLoc - uLen / 2
            If dTemp < 0 Then dTemp = 0
            Unit(idxs).loc = dTemp
            Unit(idxs).spd = vCur

            ' Running sum of effort minus resistance from unit 1, which gives the force at each
            ' coupler. dbfMax keeps its largest magnitude.
            dbfSum = dbfSum + Unit(idxs).teCur - Unit(idxs).rCur
            Unit(idxs).dbfCur = dbfSum


            If Math.Abs(dbfSum) > dbfMax Then
                dbfMax = Math.Abs(dbfSum)
            End If

        Next

    End Sub

    Sub Finalize()

        ' Variables

        Dim ed As Single
        Dim uLoc As Long
        Dim uType As Integer
        Dim temp As Single
        Dim uLoc1 As Long
        Dim idx As Long

        If rchgFlg = 1 Then
            ' With rchgFlg = 1, auxiliary charging continues past the end of the run until the
            ' battery is back at its starting charge, and its fuel is added to the fuel totals.
            ' The results are copied into the last Results row so EI picks them up.
            Do While ebtCur < ebtInit
                ed = 0
                For uLoc = 1 To nLoco
                    uLoc1 = uLoco(uLoc)
                    uType = Unit(uLoc1).uType
                    pAux = Unit(uLoc1).paMax
                    ebtCur = ebtCur + pAux * dt / 3600.0
                    temp = EffTnk2Dc(8, uType)
                    eAux = pAux / temp * dt / 3600.0
                    If uType = 3 Then eDie = eDie + eAux
                    If uType = 4 Then eBio = eBio + eAux
                    If uType = 5 Then eHyd = eHyd + eAux
                    If uType = 6 Then eBat = eBat + eAux
                Next
            Loop
            Results(kMax).eDie = eDie / 1000.0
            Results(kMax).eBio = eBio / 1000.0
            Results(kMax).eHyd = eHyd / 1000.0
            Results(kMax).eBat = eBat / 1000.0
        Else

            notch = 8
            ' Otherwise the battery deficit is priced at the notch 8 efficiency in column 6 and
            ' added to the catenary figure in EI(11).
            ed = (ebtInit - ebtCur) / EffTnk2Dc(notch, 6)

        End If


        If DetOut = 1 Then
            FileOpen(2, "Profile.csv", OpenMode.Output)
            PrintLine(2, "dVal, mVal, gVal, cVal, cFlg, vLim, vMax, aVal")

            For idx = 1 To UBound(Prof)
                Print(2, Prof(idx).dVal & ", ", Prof(idx).mVal & ", ", Prof(idx).gVal & ", ")
                Print(2, Prof(idx).cVal & ", ", Prof(idx).cFlg & ", ")
                PrintLine(2, Prof(idx).vLim & ", ", Prof(idx).vMax & ", ", Prof(idx).aVal)
            Next
            FileClose(2)
            FileOpen(2, "Results.csv", OpenMode.Output)
            ' Write Simulation Results
            PrintLine(2, "Time(min),Dist(mi),Grade(%), Curve(DoC),SpdLim(f/s),V-Max(f/s)," &
                  "Spd(f/s),Notch, Acc/Dec(fps2),teTrn(kips),dbfMax(kips)," &
                  "RegBrkg(kips),DynBrkg(kips),FriBrkg(kips),rTrn(kips)," &
                  "pTrk(kw),pBus(kw),pDie(kw),pBio(kw),pHyd(kw)," &
                  "pBat(kw),pCat(kw),pRcvr(kw),eTrk(mwh),eBus(mwh)," &
                  "ebtCur(mwh),eDie(mwh),eBio(mwh),eHyd(mwh),eBat(mwh)," &
                  "eCat(mwh),eRcv(mwh)")
            For idx = 1 To kMax
                Print(2, Results(idx).tMin & ", ", Results(idx).dMile & ", ", Results(idx).gVal & ", ", Results(idx).cVal & ", ")
                Print(2, Results(idx).vLim & ", ", Results(idx).vMax & ", ", Results(idx).vCur & ", ")
                Print(2, Results(idx).notch & ", ", Results(idx).aCur & ", ", Results(idx).teTrn & ", ")
                Print(2, Results(idx).dbfMax & ", ", Results(idx).rbCur & ", ", Results(idx).dbCur & ", ")
                Print(2, Results(idx).fbCur & ", ", Results(idx).rTrn & ", ", Results(idx).pTrk & ", ")
                Print(2, Results(idx).pBus & ", ", Results(idx).pDie & ", ", Results(idx).pBio & ", ")
                Print(2, Results(idx).pHyd & ", ", Results(idx).pBat & ", ", Results(idx).pCat & ", ")
                Print(2, Results(idx).pRcvr & ", ", Results(idx).eTrk & ", ", Results(idx).eBus & ", ")
                Print(2, Results(idx).ebtCur & ", ", Results(idx).eDie & ", ", Results(idx).eBio & ", ")
                Print(2, Results(idx).eHyd & ", ", Results(idx).eBat & ", ", Results(idx).eCat & ", ")
                PrintLine(2, Results(idx).eRcv)
            Next

            FileClose(2)
        End If

        ' Create Summary Output with and without Hybrid Batteries Charged
        '
        EI(1) = tCur / 3600.0
        EI(2) = dMax / 5280.0
        EI(3) = TotNet / 2.0
        EI(4) = Results(kMax).eTrk / NetTonMi
        EI(5) = Results(kMax).eBus / NetTonMi
        ' Net change in battery energy per million net ton-miles.
        EI(6) = Results(kMax).ebtCur / NetTonMi - ebtInit / 1000.0 / NetTonMi
        EI(7) = Results(kMax).eDie / NetTonMi
        EI(8) = Results(kMax).eBio / NetTonMi
        EI(9) = Results(kMax).eHyd / NetTonMi
        EI(10) = Results(kMax).eBat / NetTonMi
        EI(11) = Results(kMax).eCat / NetTonMi + ed / 1000.0 / NetTonMi
        EI(12) = Results(kMax).eRcv / NetTonMi
        FileOpen(2, "EnergyInt.csv", OpenMode.Output)
        PrintLine(2, "Reg, Tech, trnLen, Hours, Miles, netTon, eTrk, eBus, ebtCur, eDie, eBio, eHyd, eBat, eCat, eRcv")
        ' The header lists 15 names, and Reg, Tech, TrnLen plus EI(1) to EI(12) fill them in
        ' order.
        Print(2, Reg & ", ", Tech & ", ", TrnLen & ", ")
        For idx = 1 To 11
            Print(2, EI(idx) & ", ")
        Next
        PrintLine(2, EI(12))
        FileClose(2)

    End Sub

    ''' <summary>
    ''' Arguments and result are untyped, so the comparison is late-bound on Object.
    ''' </summary>
    Public Function max(x1, x2)
        If x1 > x2 Then
            max = x1
        Else
            max = x2
        End If
    End Function

    Public Function min(x1, x2)
        If x1 < x2 Then
            min = x1
        Else
            min = x2
        End If
    End Function
End Module
