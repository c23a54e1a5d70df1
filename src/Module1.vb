' Runs a SAP2000 model from the command line through its API and exports results to
' semicolon-separated files. Main parses the model path and flags, locates and starts SAP2000, and
' opens the model. It runs the analysis unless the requested link case already has status 3 or 4,
' then pulls per-link deformation and force series for one case and, optionally, modal periods for
' another. All SAP2000 data is copied into U and F lists keyed by link name before the application
' is closed, because the link export that follows runs without it. Any failure jumps to EndExec,
' which closes SAP2000 if it is still open.
Imports SAP2000v18
Module Module1

    Sub Main()
        Dim mySapObject As cOAPI = Nothing

        Dim mySapModel As cSapModel
        Dim ret As Long = 0
        ' Keyed by link name; each U holds that link's deformation series, filled in the
        ' extraction loop and read only after SAP2000 has closed.
        Dim linkDeformations As New Dictionary(Of String, U)
        ' Keyed by link name; each F holds that link's force series, thinned in the extraction
        ' loop so its indices line up with the matching U.
        Dim linkForces As New Dictionary(Of String, F)
        ' Step values of the first link only, used as the first column and as the row count of the
        ' links file.
        Dim time As New List(Of Double)

        Dim sapHelper As cHelper = New Helper()

        Dim index As Integer

        Dim cases As String() = Nothing
        Dim status As Integer() = Nothing

        Dim casesn As Long = 0
        Dim hideSAP As Boolean
        Dim modal As String

        Dim linkNames As String() = Nothing
        Dim linkNamesn As Long = 0

        Dim linkU1 As Double()
        Dim linkR1 As Double()
        Dim linkU2 As Double()
        Dim linkR2 As Double()
        Dim linkU3 As Double()
        Dim linkR3 As Double()

        Dim linkObj As String()
        Dim linkElm As String()
        Dim linkPointElm As String()
        Dim linkLoadCase As String()
        Dim linkStepType As String()
        Dim linkStepNum As Double()
        Dim linkT As Double()
        Dim linkM2 As Double()
        Dim linkM3 As Double()
        Dim linkV2 As Double()
        Dim linkV3 As Double()
        Dim linkF1 As Double()

        Dim resulti As Long = 0
        Dim resultn As Long = 0

        Dim modeNames As String() = Nothing
        Dim modeStepType As String()
        Dim modePeriod As Double()
        Dim modeFrequency As Double()
        Dim modeCircFreq As Double()
        Dim modeEigenValue As Double()
        Dim modeNumbern As Long = 0
        Dim modeNumber As Double()

        Dim file As String = ""

        Dim row As String

        ' Maps each case name to True when GetCaseStatus reports 3 or 4, and to False otherwise;
        ' this decides whether the analysis must be run.
        Dim filterOutput As New Dictionary(Of String, Boolean)

        Dim filterZeroForce As Boolean

        ' Stays empty unless -l is given, and an empty value skips both link extraction and link
        ' export.
        Dim linkCase As String = ""
        filterZeroForce = False
        hideSAP = False


        ' Stays empty unless -m is given, and an empty value skips the periods file.
        modal = ""

        Dim VERSION As String = "1.4"
        Console.WriteLine("-------------------------------------------------------")
        Console.WriteLine("SapRunner v." & VERSION & " - Batch operations with SAP2000")
        Console.WriteLine("Jane Doe (c) 2014-2017 - jane.doe@mail.example")
        Console.WriteLine("-------------------------------------------------------")


        ' With no arguments only the usage text is printed; EndExec is then reached with no
        ' SAP2000 object.
        If My.Application.CommandLineArgs.Count = 0 Then
            Console.WriteLine("Usage: sapRunner.exe full-path-to-SAP-file [-l THcaseName] [-r] [-m modalCase]")
            Console.WriteLine("The optional flag -l extracts links force-displacement diagrams from non-linear analysis.")
            Console.WriteLine("The optional flag -r removes from the output the link responses with zero force.")
            Console.WriteLine("The optional flag -m extracts periods from the specified modalCase.")
            Console.WriteLine("The optional flag -h hides the SAP2000 application.")
            Console.WriteLine("Eg: sapRunner.exe C:\test.s2k -l thloadcase")
            GoTo EndExec
        End If

        ' The first argument is always the model path, and flags follow it. A bare file name is
        ' resolved against the executable's folder, so "model.s2k" becomes "<exe
        ' folder>\model.s2k", while a path that has a folder keeps it.
        file = My.Application.CommandLineArgs(0)
        Dim foldername, filename As String
        foldername = System.IO.Path.GetDirectoryName(file)
        If foldername = "" Then
            foldername = My.Application.Info.DirectoryPath
        End If
        filename = System.IO.Path.GetFileName(file)
        file = foldername & "\" & filename

        If Not System.IO.File.Exists(file) Then
            Console.WriteLine("ERROR: SAP file not found. Exiting...")
            GoTo EndExec
        End If

        ' Scans every argument, including the model path, so flags may come in any order, and a
        ' later -l or -m overrides an earlier one.
        For idx = 0 To My.Application.CommandLineArgs.Count - 1

            If My.Application.CommandLineArgs(idx) = "-l" Then
                Try
                    ' The value is the next argument, whatever it is. When -l is the last
                    ' argument, the lookup runs past the end and throws, and the program exits.
                    linkCase = My.Application.CommandLineArgs(idx + 1)
                Catch ex As Exception
                    Console.WriteLine("ERROR: Please specify the TH case name. Exiting...")
                    GoTo EndExec
                End Try

            End If

            If My.Application.CommandLineArgs(idx) = "-h" Then
                hideSAP = True
            End If

            If My.Application.CommandLineArgs(idx) = "-r" Then
                filterZeroForce = True
            End If

            If My.Application.CommandLineArgs(idx) = "-m" Then
                Try
                    ' Same rule as -l: the next argument is the modal case name, and a trailing -m
                    ' ends the run.
                    modal = My.Application.CommandLineArgs(idx + 1)
                Catch ex As Exception
                    Console.WriteLine("ERROR: Please specify the modal case name. Exiting...")
                    GoTo EndExec
                End Try
            End If

        Next

        '------------------------------------------------------
        ' Initialize SAP
        '------------------------------------------------------

        Dim appName As String = "sap2000.exe"
        ' This default is only the prefilled answer of the prompt below. The folder must end with
        ' a backslash because appName is appended directly.
        Dim basePath As String = "C:\Program Files\Computers and Structures\SAP2000 18\"

        ' A sapPath.dat beside the executable takes precedence over the registry. Its whole text
        ' is used as the folder, so it must hold just the folder, ending with a backslash.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\sapPath.dat") Then
            basePath = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\sapPath.dat")
        Else
            ' A missing key or value gives Nothing, which VB compares equal to "". In that case
            ' the user is asked for the folder, and the typed folder is not cached.
            Dim resultString As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Computers and Structures, Inc.\SAP2000\18", "Install path", Nothing)
            If resultString = "" Then
                basePath = InputBox("Please enter SAP2000.exe program path", "Input required", basePath)
            Else
                basePath = resultString
                ' The registry folder is cached only when sap2000.exe exists there, so a registry
                ' entry that points elsewhere is looked up again on the next run.
                If System.IO.File.Exists(basePath & appName) Then
                    System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\sapPath.dat", basePath)
                End If
            End If
        End If

        Try
            ' Any exception from creating the API object is reported as a missing installation.
            mySapObject = sapHelper.CreateObject(basePath & appName)
        Catch ex As Exception
            Console.WriteLine("ERROR: Cannot find SAP2000 installation. Exiting...")
            GoTo EndExec
        End Try
        ' start Sap2000 application
        mySapObject.ApplicationStart(eUnits.kip_in_F, True, "")

        ' get a reference to cSapModel object
        mySapModel = mySapObject.SapModel

        ' Hide application window to speed-up execution
        If hideSAP Then
            ' A failed hide is only reported, and the run continues with the window visible.
            ret = mySapObject.Hide()
            If ret <> 0 Then Console.WriteLine("WARNING: Cannot hide SAP2000.")
        End If


        ' initialize model
        ret = mySapModel.InitializeNewModel(eUnits.kip_in_F)
        ' As with the other checked calls, a non-zero return is treated as failure and ends the
        ' run.
        If ret <> 0 Then
            Console.WriteLine("ERROR: Cannot initialize model. Exiting...")
            GoTo EndExec
        End If

        ' open file
        ret = mySapModel.File.OpenFile(file)
        If ret <> 0 Then
            Console.WriteLine("ERROR: Cannot open model. Exiting...")
            GoTo EndExec
        End If

        '------------------------------------------------------
        ' Check that SAP2000 model contains relevant load case
        '------------------------------------------------------
        ret = mySapModel.Analyze.GetCaseStatus(casesn, cases, status)
        ' GetCaseStatus fills cases and status as parallel arrays, so the same index pairs each
        ' case with its status code.
        For index = 0 To cases.Length - 1
            If status(index) = 4 Or status(index) = 3 Then
                filterOutput.Add(cases(index), True)
            Else
                filterOutput.Add(cases(index), False)
            End If

        Next

        ' Analysis runs when the link case exists but is flagged False, or when it is absent. Only
        ' an existing case flagged True skips RunAnalysis.
        If filterOutput.ContainsKey(linkCase) Then
            If filterOutput(linkCase) = False Then
                '------------------------------------------------------
                ' Run analysis
                '------------------------------------------------------
                ret = mySapModel.Analyze.RunAnalysis()
                If ret <> 0 Then
                    Console.WriteLine("ERROR: Cannot run analysis. Exiting...")
                    GoTo EndExec
                End If
            End If
        Else
            ' Without -l the name is empty and normally absent, so this warning is printed and the
            ' whole model is analysed.
            Console.WriteLine("WARNING: TH case not found in the model. Running analysis...")
            '------------------------------------------------------
            ' Run analysis
            '------------------------------------------------------
            ret = mySapModel.Analyze.RunAnalysis()
            If ret <> 0 Then
                Console.WriteLine("ERROR: Cannot run analysis. Exiting...")
                GoTo EndExec
            End If
        End If

        '------------------------------------------------------
        ' Get link names
        '------------------------------------------------------
        ret = mySapModel.LinkObj.GetNameList(linkNamesn, linkNames)

        ' GetNameList fills linkNames, and linkNamesn is used as the link count by every later
        ' loop.
        If ret <> 0 Then
            Console.WriteLine("ERROR: Cannot found any link in the model. Exiting...")
            GoTo EndExec
        End If

        ' Link results are read only while SAP2000 is open; they are written to file after it
        ' closes.
        If linkCase <> "" Then

            'turn off all cases for output in analysis
            ret = mySapModel.Results.Setup.DeselectAllCasesAndCombosForOutput

            ' A failure here is only reported, and the run goes on to select the case.
            If ret <> 0 Then
                Console.WriteLine("ERROR: Cannot find step-by-step data, envelope ouput used.")
            End If

            ' Only the -l case is selected, so the result arrays below hold that case's steps
            ' alone.
            ret = mySapModel.Results.Setup.SetCaseSelectedForOutput(linkCase, True)

            If ret <> 0 Then
                Console.WriteLine("ERROR: Cannot find TH loadcase. Exiting...")
                GoTo EndExec
            End If

            ' get results for nonlinear analysis cases
            ret = mySapModel.Results.Setup.SetOptionModalHist(2)
            ret = mySapModel.Results.Setup.SetOptionDirectHist(2)
            ret = mySapModel.Results.Setup.SetOptionMultiStepStatic(2)
            ret = mySapModel.Results.Setup.SetOptionNLStatic(2)

            ' get link forces results from analysis
            Dim firstLink As Boolean = True

            ' For each link, deformations are requested first and then forces. Both calls
            ' overwrite the shared output arrays, so each series is copied into lists before the
            ' next call.
            For resulti = 0 To linkNamesn - 1
                ' The entries are created first so that the assignments below can reach them by
                ' link name.
                linkDeformations.Add(linkNames(resulti), New U)
                linkForces.Add(linkNames(resulti), New F)

                ' resultn receives the number of returned rows, and each output array holds one
                ' entry per row.
                ret = mySapModel.Results.LinkDeformation(linkNames(resulti), eItemTypeElm.ObjectElm, resultn, linkObj, linkElm, linkLoadCase, linkStepType, linkStepNum, linkU1, linkU2, linkU3, linkR1, linkR2, linkR3)

                If ret <> 0 Then
                    Console.WriteLine("ERROR: Cannot get U-links. Exiting...")
                    GoTo EndExec
                End If
                linkDeformations(linkNames(resulti)).U1 = linkU1.ToList
                linkDeformations(linkNames(resulti)).U2 = linkU2.ToList
                linkDeformations(linkNames(resulti)).U3 = linkU3.ToList
                linkDeformations(linkNames(resulti)).R1 = linkR1.ToList
                linkDeformations(linkNames(resulti)).R2 = linkR2.ToList
                linkDeformations(linkNames(resulti)).R3 = linkR3.ToList

                ' save only time reference
                If firstLink Then
                    'first link is enough to find the time
                    time = linkStepNum.ToList
                    ' Later links are assumed to share the first link's steps, because the export
                    ' indexes every link's lists with the same step index.
                    firstLink = False
                End If

                ret = mySapModel.Results.LinkForce(linkNames(resulti), eItemTypeElm.ObjectElm, resultn, linkObj, linkElm, linkPointElm, linkLoadCase, linkStepType, linkStepNum, linkF1, linkV2, linkV3, linkT, linkM2, linkM3)

                If ret <> 0 Then
                    Console.WriteLine("ERROR: Cannot get Fi-links. Exiting...")
                    GoTo EndExec
                End If


                ' These force lists start with their full returned length and are thinned just
                ' below.
                linkForces(linkNames(resulti)).P = linkF1.ToList
                linkForces(linkNames(resulti)).V2 = linkV2.ToList
                linkForces(linkNames(resulti)).V3 = linkV3.ToList
                linkForces(linkNames(resulti)).T = linkT.ToList
                linkForces(linkNames(resulti)).M2 = linkM2.ToList
                linkForces(linkNames(resulti)).M3 = linkM3.ToList

                ' remove negative link response (to get the same number of values as displacements)
                Dim indexToBeRemoved As New List(Of Long)

                ' Collects every odd index. For P with 6 samples this gives 1, 3 and 5, which
                ' leaves samples 0, 2 and 4 and matches a deformation series of 3. The force
                ' series must be twice as long as the deformation series for the two to align.
                For indexSample = 1 To linkForces(linkNames(resulti)).P.Count - 1 Step 2
                    indexToBeRemoved.Add(indexSample)
                Next

                ' Removal runs from the highest index down. Removing index 1 first would shift 3
                ' and 5 to 2 and 4, and the wrong samples would be dropped. All six lists use P's
                ' indices, so all must have P's length.
                For ii = indexToBeRemoved.Count - 1 To 0 Step -1
                    linkForces(linkNames(resulti)).P.RemoveAt(indexToBeRemoved(ii))
                    linkForces(linkNames(resulti)).V2.RemoveAt(indexToBeRemoved(ii))
                    linkForces(linkNames(resulti)).V3.RemoveAt(indexToBeRemoved(ii))
                    linkForces(linkNames(resulti)).T.RemoveAt(indexToBeRemoved(ii))
                    linkForces(linkNames(resulti)).M2.RemoveAt(indexToBeRemoved(ii))
                    linkForces(linkNames(resulti)).M3.RemoveAt(indexToBeRemoved(ii))
                Next

            Next

        End If

        '------------------------------------------------------
        ' Extract modal periods
        '------------------------------------------------------
        If modal <> "" Then
            'turn off all cases for output in analysis
            ret = mySapModel.Results.Setup.DeselectAllCasesAndCombosForOutput
            ' Only the return of ModalPeriod is checked, so the selection calls before it can fail
            ' without a message.
            ret = mySapModel.Results.Setup.SetCaseSelectedForOutput(modal, True)
            ret = mySapModel.Results.ModalPeriod(modeNumbern, modeNames, modeStepType, modeNumber, modePeriod, modeFrequency, modeCircFreq, modeEigenValue)

            If ret <> 0 Then
                Console.WriteLine("ERROR: Cannot get modal periods. Exiting...")
                GoTo EndExec
            End If

            ' The output name comes from the raw first argument, not the resolved path. TrimEnd
            ' strips any trailing '.', 'c', 's' or 'v' characters rather than a suffix; for
            ' "model.s2k" nothing is stripped, which gives "model.s2k-PERIODS.csv".
            Dim sw As New System.IO.StreamWriter(My.Application.CommandLineArgs(0).TrimEnd(".csv".ToCharArray) & "-PERIODS.csv", False)

            ' Fields are separated by semicolons and each row ends with one. Numbers use default
            ' formatting.
            sw.WriteLine("Mode;Period;Frequency;")

            ' One row is written per mode, using the same index into modeNumber, modePeriod and
            ' modeFrequency, which ModalPeriod fills in parallel.
            For iii As Integer = 0 To modePeriod.Length - 1
                sw.WriteLine(modeNumber(iii) & ";" & modePeriod(iii) & ";" & modeFrequency(iii) & ";")
            Next

            sw.Close()

        End If

        ' close SAP and return
        mySapObject.ApplicationExit(False)

        ' clean up variables
        mySapModel = Nothing
        ' After this, mySapObject is Nothing, so on the normal path the ApplicationExit call at
        ' EndExec throws and is ignored.
        mySapObject = Nothing

        '----------------EXPORT LINK RESULTS --------------------------
        If linkCase <> "" Then

            ' Keys are the link name plus _1 to _6, one for each force-deformation pair. The value
            ' is 1 when both members of the pair have a non-zero peak magnitude, and 0 otherwise.
            Dim significantLink As New Dictionary(Of String, Integer)

            For linkidx = 0 To linkNamesn - 1
                ' Peak magnitude is max(Max, -Min); for example, P ranging from -3 to 2 gives
                ' max(2, 3) = 3 > 0. Each list needs at least one sample, because Max and Min
                ' require a non-empty sequence. The pairs are P-U1, V2-U2, V3-U3, T-R1, M2-R2 and
                ' M3-R3.
                significantLink.Add(linkNames(linkidx) & "_1", If((Math.Max(linkForces(linkNames(linkidx)).P.Max, -linkForces(linkNames(linkidx)).P.Min) > 0) And (Math.Max(linkDeformations(linkNames(linkidx)).U1.Max, -linkDeformations(linkNames(linkidx)).U1.Min) > 0), 1, 0))
                significantLink.Add(linkNames(linkidx) & "_2", If((Math.Max(linkForces(linkNames(linkidx)).V2.Max, -linkForces(linkNames(linkidx)).V2.Min) > 0) And (Math.Max(linkDeformations(linkNames(linkidx)).U2.Max, -linkDeformations(linkNames(linkidx)).U2.Min) > 0), 1, 0))
                significantLink.Add(linkNames(linkidx) & "_3", If((Math.Max(linkForces(linkNames(linkidx)).V3.Max, -linkForces(linkNames(linkidx)).V3.Min) > 0) And (Math.Max(linkDeformations(linkNames(linkidx)).U3.Max, -linkDeformations(linkNames(linkidx)).U3.Min) > 0), 1, 0))
                significantLink.Add(linkNames(linkidx) & "_4", If((Math.Max(linkForces(linkNames(linkidx)).T.Max, -linkForces(linkNames(linkidx)).T.Min) > 0) And (Math.Max(linkDeformations(linkNames(linkidx)).R1.Max, -linkDeformations(linkNames(linkidx)).R1.Min) > 0), 1, 0))
                significantLink.Add(linkNames(linkidx) & "_5", If((Math.Max(linkForces(linkNames(linkidx)).M2.Max, -linkForces(linkNames(linkidx)).M2.Min) > 0) And (Math.Max(linkDeformations(linkNames(linkidx)).R2.Max, -linkDeformations(linkNames(linkidx)).R2.Min) > 0), 1, 0))
                significantLink.Add(linkNames(linkidx) & "_6", If((Math.Max(linkForces(linkNames(linkidx)).M3.Max, -linkForces(linkNames(linkidx)).M3.Min) > 0) And (Math.Max(linkDeformations(linkNames(linkidx)).R3.Max, -linkDeformations(linkNames(linkidx)).R3.Min) > 0), 1, 0))
            Next

            ' Named by the same rule as the periods file, for example "model.s2k-LINKS.csv". An
            ' existing file is overwritten.
            Dim sw As New System.IO.StreamWriter(My.Application.CommandLineArgs(0).TrimEnd(".csv".ToCharArray) & "-LINKS.csv", False)

            Dim head As String = "Time"

            ' write header
            For linkidx = 0 To linkNamesn - 1
                ' With -r, a column pair is written only for a significant component. The row loop
                ' below applies the same tests in the same order, so each value stays under its
                ' header.
                If filterZeroForce Then
                    If significantLink(linkNames(linkidx) & "_1") > 0 Then
                        head = head & ";U1-" & linkNames(linkidx) & ";F1-" & linkNames(linkidx)
                    End If
                    If significantLink(linkNames(linkidx) & "_2") > 0 Then
                        head = head & ";U2-" & linkNames(linkidx) & ";F2-" & linkNames(linkidx)
                    End If
                    If significantLink(linkNames(linkidx) & "_3") > 0 Then
                        head = head & ";U3-" & linkNames(linkidx) & ";F3-" & linkNames(linkidx)
                    End If
                    If significantLink(linkNames(linkidx) & "_4") > 0 Then
                        head = head & ";R1-" & linkNames(linkidx) & ";M1-" & linkNames(linkidx)
                    End If
                    If significantLink(linkNames(linkidx) & "_5") > 0 Then
                        head = head & ";R2-" & linkNames(linkidx) & ";M2-" & linkNames(linkidx)
                    End If
                    If significantLink(linkNames(linkidx) & "_6") > 0 Then
                        head = head & ";R3-" & linkNames(linkidx) & ";M3-" & linkNames(linkidx)
                    End If
                Else
                    ' Without -r, every link gets all six pairs, which is 12 columns per link
                    ' after Time.
                    head = head & ";U1-" & linkNames(linkidx) & ";F1-" & linkNames(linkidx)
                    head = head & ";U2-" & linkNames(linkidx) & ";F2-" & linkNames(linkidx)
                    head = head & ";U3-" & linkNames(linkidx) & ";F3-" & linkNames(linkidx)
                    head = head & ";R1-" & linkNames(linkidx) & ";M1-" & linkNames(linkidx)
                    head = head & ";R2-" & linkNames(linkidx) & ";M2-" & linkNames(linkidx)
                    head = head & ";R3-" & linkNames(linkidx) & ";M3-" & linkNames(linkidx)
                End If
            Next
            sw.WriteLine(head)


            ' One row is written per entry of the first link's step list. Every link's lists are
            ' indexed with timeIdx, so each must have at least time.Count samples.
            For timeIdx = 0 To time.Count - 1
                ' Time uses default formatting, while results use E10, which is scientific
                ' notation with ten digits after the point; for example, 0.00125 becomes
                ' 1.2500000000E-003.
                row = time(timeIdx).ToString
                For linkidx = 0 To linkNamesn - 1
                    If filterZeroForce Then
                        If significantLink(linkNames(linkidx) & "_1") > 0 Then
                            row = row & ";" & linkDeformations(linkNames(linkidx)).U1(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).P(timeIdx).ToString("E10")
                        End If
                        If significantLink(linkNames(linkidx) & "_2") > 0 Then
                            row = row & ";" & linkDeformations(linkNames(linkidx)).U2(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).V2(timeIdx).ToString("E10")
                        End If
                        If significantLink(linkNames(linkidx) & "_3") > 0 Then
                            row = row & ";" & linkDeformations(linkNames(linkidx)).U3(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).V3(timeIdx).ToString("E10")
                        End If
                        If significantLink(linkNames(linkidx) & "_4") > 0 Then
                            row = row & ";" & linkDeformations(linkNames(linkidx)).R1(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).T(timeIdx).ToString("E10")
                        End If
                        If significantLink(linkNames(linkidx) & "_5") > 0 Then
                            row = row & ";" & linkDeformations(linkNames(linkidx)).R2(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).M2(timeIdx).ToString("E10")
                        End If
                        If significantLink(linkNames(linkidx) & "_6") > 0 Then
                            row = row & ";" & linkDeformations(linkNames(linkidx)).R3(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).M3(timeIdx).ToString("E10")
                        End If
                    Else
                        row = row & ";" & linkDeformations(linkNames(linkidx)).U1(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).P(timeIdx).ToString("E10")
                        row = row & ";" & linkDeformations(linkNames(linkidx)).U2(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).V2(timeIdx).ToString("E10")
                        row = row & ";" & linkDeformations(linkNames(linkidx)).U3(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).V3(timeIdx).ToString("E10")
                        row = row & ";" & linkDeformations(linkNames(linkidx)).R1(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).T(timeIdx).ToString("E10")
                        row = row & ";" & linkDeformations(linkNames(linkidx)).R2(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).M2(timeIdx).ToString("E10")
                        row = row & ";" & linkDeformations(linkNames(linkidx)).R3(timeIdx).ToString("E10") & ";" & linkForces(linkNames(linkidx)).M3(timeIdx).ToString("E10")
                    End If
                Next
                sw.WriteLine(row)
            Next

            ' The file is closed before the existence check below, so the launched tool sees the
            ' complete contents.
            sw.Close()
        End If

        ' Starts SpringFilterGUI.exe from the executable's folder, passing the quoted CSV path and
        ' the arguments hide 0. Only the file's existence is checked, so a links file from an
        ' earlier run also launches it, even without -l.
        If IO.File.Exists(My.Application.CommandLineArgs(0).TrimEnd(".csv".ToCharArray) & "-LINKS.csv") Then
            System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\SpringFilterGUI.exe", """" & My.Application.CommandLineArgs(0).TrimEnd(".csv".ToCharArray) & "-LINKS.csv"" hide 0")
        End If

' Every error path jumps here, and normal completion also falls through to this point.
EndExec:

        Try
            ' After an early exit with SAP2000 open, this closes it. If creation failed or the
            ' normal path already cleared mySapObject, the call throws and the empty Catch ignores
            ' it.
            mySapObject.ApplicationExit(False)
            mySapModel = Nothing
            mySapObject = Nothing

        Catch ex As Exception

        End Try


        ' Printed on every path, successful or not.
        Console.WriteLine("Execution ended.")

    End Sub


    ''' <summary>
    ''' Deformation series of one link, with one list per component, each aligned by index with the
    ''' step list.
    ''' </summary>
    Public Class U
        Public U1 As New List(Of Double)
        Public U2 As New List(Of Double)
        Public U3 As New List(Of Double)
        Public R1 As New List(Of Double)
        Public R2 As New List(Of Double)
        Public R3 As New List(Of Double)
    End Class

    ''' <summary>
    ''' Force series of one link, filled from the force arrays and thinned to match U. In the
    ''' export, P pairs with U1, V2 with U2, V3 with U3, T with R1, M2 with R2 and M3 with R3.
    ''' </summary>
    Public Class F
        Public P As New List(Of Double)
        Public V2 As New List(Of Double)
        Public V3 As New List(Of Double)
        Public T As New List(Of Double)
        Public M2 As New List(Of Double)
        Public M3 As New List(Of Double)
    End Class
End Module
