' Stand-in for SAP2000 v18's API assembly (namespace SAP2000v18). SAP2000 is a whole structural
' analysis application that cannot be had here, so this plain stand-in runs no solver: it reads a
' model written in the text form of SAP2000's .s2k files and hands back the results that the file
' holds. Only the members that sapRunner calls are here; each call returns 0 for success. ModalPeriod
' fails, leaving its arrays as they were, when no selected and analysed case has modal periods.
'
' Model format: a line TABLE:  "NAME" starts a table; each following non-blank line is one row of
' Field=Value pairs separated by spaces. Tables: CASE STATUS (Case, Status), LINKS (Link),
' LINK DEFORMATIONS (Link, Case, Step, U1, U2, U3, R1, R2, R3), LINK FORCES (Link, Case, Step, P,
' V2, V3, T, M2, M3; I end then J end for each step) and MODAL PERIODS (Case, Mode, Period).

Public Enum eUnits
    kip_in_F
End Enum

Public Enum eItemTypeElm
    ObjectElm
End Enum

Public Interface cHelper
    Function CreateObject(fullPath As String) As cOAPI
End Interface

Public Class Helper
    Implements cHelper

    ' fullPath names the application's executable; when no file is there, there is no installation.
    Public Function CreateObject(fullPath As String) As cOAPI Implements cHelper.CreateObject
        If Not IO.File.Exists(fullPath) Then Throw New IO.FileNotFoundException("No SAP2000 at " & fullPath, fullPath)
        Return New cOAPI
    End Function
End Class

Public Class cOAPI
    Public ReadOnly Property SapModel As New cSapModel

    Public Function ApplicationStart(units As eUnits, visible As Boolean, fileName As String) As Integer
        Return 0
    End Function

    Public Function Hide() As Integer
        Return 0
    End Function

    Public Function ApplicationExit(fileSave As Boolean) As Integer
        Return 0
    End Function
End Class

Public Class cSapModel
    ' The open model's tables by name, each row a map of field names to values.
    Friend Tables As New Dictionary(Of String, List(Of Dictionary(Of String, String)))
    ' Cases whose results are selected for output.
    Friend Selected As New HashSet(Of String)

    Public ReadOnly Property File As New cFile With {.Model = Me}
    Public ReadOnly Property Analyze As New cAnalyze With {.Model = Me}
    Public ReadOnly Property LinkObj As New cLinkObj With {.Model = Me}
    Public ReadOnly Property Results As New cAnalysisResults With {.Model = Me}

    Public Function InitializeNewModel(units As eUnits) As Integer
        Tables.Clear()
        Selected.Clear()
        Return 0
    End Function

    Friend Function Rows(table As String) As List(Of Dictionary(Of String, String))
        Return If(Tables.ContainsKey(table), Tables(table), New List(Of Dictionary(Of String, String)))
    End Function

    ' Rows of a result table whose case is selected for output and analysed (status 3 or 4).
    Friend Function Output(table As String) As List(Of Dictionary(Of String, String))
        Dim analysed = Rows("CASE STATUS").Where(Function(c) c("Status") = "3" Or c("Status") = "4").Select(Function(c) c("Case"))
        Return Rows(table).Where(Function(r) Selected.Contains(r("Case")) And analysed.Contains(r("Case"))).ToList
    End Function
End Class

Public Class cFile
    Friend Model As cSapModel

    Public Function OpenFile(fileName As String) As Integer
        Dim table As List(Of Dictionary(Of String, String)) = Nothing
        Try
            For Each line In IO.File.ReadAllLines(fileName)
                If line.StartsWith("TABLE:") Then
                    table = New List(Of Dictionary(Of String, String))
                    Model.Tables(line.Substring(6).Trim.Trim(""""c)) = table
                ElseIf line.Trim <> "" Then
                    Dim row As New Dictionary(Of String, String)
                    For Each pair In line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        row(pair.Split("="c)(0)) = pair.Split("="c)(1)
                    Next
                    table.Add(row)
                End If
            Next
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
End Class

Public Class cAnalyze
    Friend Model As cSapModel

    Public Function GetCaseStatus(ByRef numberItems As Integer, ByRef caseName As String(), ByRef status As Integer()) As Integer
        Dim rows = Model.Rows("CASE STATUS")
        numberItems = rows.Count
        caseName = rows.Select(Function(r) r("Case")).ToArray
        status = rows.Select(Function(r) CInt(r("Status"))).ToArray
        Return 0
    End Function

    Public Function RunAnalysis() As Integer
        For Each row In Model.Rows("CASE STATUS")
            row("Status") = "4"
        Next
        Return 0
    End Function
End Class

Public Class cLinkObj
    Friend Model As cSapModel

    Public Function GetNameList(ByRef numberNames As Integer, ByRef myName As String()) As Integer
        myName = Model.Rows("LINKS").Select(Function(r) r("Link")).ToArray
        numberNames = myName.Length
        Return 0
    End Function
End Class

Public Class cAnalysisResultsSetup
    Friend Model As cSapModel

    Public Function DeselectAllCasesAndCombosForOutput() As Integer
        Model.Selected.Clear()
        Return 0
    End Function

    Public Function SetCaseSelectedForOutput(name As String, selected As Boolean) As Integer
        If Not Model.Rows("CASE STATUS").Any(Function(r) r("Case") = name) Then Return 1
        If selected Then Model.Selected.Add(name) Else Model.Selected.Remove(name)
        Return 0
    End Function

    Public Function SetOptionModalHist(value As Integer) As Integer
        Return 0
    End Function

    Public Function SetOptionDirectHist(value As Integer) As Integer
        Return 0
    End Function

    Public Function SetOptionMultiStepStatic(value As Integer) As Integer
        Return 0
    End Function

    Public Function SetOptionNLStatic(value As Integer) As Integer
        Return 0
    End Function
End Class

Public Class cAnalysisResults
    Friend Model As cSapModel

    Public ReadOnly Property Setup As cAnalysisResultsSetup
        Get
            Return New cAnalysisResultsSetup With {.Model = Model}
        End Get
    End Property

    Private Shared Function Values(rows As List(Of Dictionary(Of String, String)), field As String) As Double()
        Return rows.Select(Function(r) Double.Parse(r(field), Globalization.CultureInfo.InvariantCulture)).ToArray
    End Function

    Private Shared Function Texts(rows As List(Of Dictionary(Of String, String)), field As String) As String()
        Return rows.Select(Function(r) r(field)).ToArray
    End Function

    Private Shared Function Same(rows As List(Of Dictionary(Of String, String)), text As String) As String()
        Return rows.Select(Function(r) text).ToArray
    End Function

    Public Function LinkDeformation(name As String, itemTypeElm As eItemTypeElm, ByRef numberResults As Integer, ByRef obj As String(), ByRef elm As String(), ByRef loadCase As String(), ByRef stepType As String(), ByRef stepNum As Double(), ByRef u1 As Double(), ByRef u2 As Double(), ByRef u3 As Double(), ByRef r1 As Double(), ByRef r2 As Double(), ByRef r3 As Double()) As Integer
        Dim rows = Model.Output("LINK DEFORMATIONS").Where(Function(r) r("Link") = name).ToList
        numberResults = rows.Count
        obj = Same(rows, name) : elm = Same(rows, name) : loadCase = Texts(rows, "Case") : stepType = Same(rows, "Step")
        stepNum = Values(rows, "Step")
        u1 = Values(rows, "U1") : u2 = Values(rows, "U2") : u3 = Values(rows, "U3")
        r1 = Values(rows, "R1") : r2 = Values(rows, "R2") : r3 = Values(rows, "R3")
        Return 0
    End Function

    Public Function LinkForce(name As String, itemTypeElm As eItemTypeElm, ByRef numberResults As Integer, ByRef obj As String(), ByRef elm As String(), ByRef pointElm As String(), ByRef loadCase As String(), ByRef stepType As String(), ByRef stepNum As Double(), ByRef p As Double(), ByRef v2 As Double(), ByRef v3 As Double(), ByRef t As Double(), ByRef m2 As Double(), ByRef m3 As Double()) As Integer
        Dim rows = Model.Output("LINK FORCES").Where(Function(r) r("Link") = name).ToList
        numberResults = rows.Count
        obj = Same(rows, name) : elm = Same(rows, name) : pointElm = Same(rows, "") : loadCase = Texts(rows, "Case") : stepType = Same(rows, "Step")
        stepNum = Values(rows, "Step")
        p = Values(rows, "P") : v2 = Values(rows, "V2") : v3 = Values(rows, "V3")
        t = Values(rows, "T") : m2 = Values(rows, "M2") : m3 = Values(rows, "M3")
        Return 0
    End Function

    Public Function ModalPeriod(ByRef numberResults As Integer, ByRef loadCase As String(), ByRef stepType As String(), ByRef stepNum As Double(), ByRef period As Double(), ByRef frequency As Double(), ByRef circFreq As Double(), ByRef eigenValue As Double()) As Integer
        Dim rows = Model.Output("MODAL PERIODS")
        If rows.Count = 0 Then Return 1
        numberResults = rows.Count
        loadCase = Texts(rows, "Case") : stepType = Same(rows, "Mode")
        stepNum = Values(rows, "Mode")
        period = Values(rows, "Period")
        frequency = period.Select(Function(x) 1 / x).ToArray
        circFreq = period.Select(Function(x) 2 * Math.PI / x).ToArray
        eigenValue = circFreq.Select(Function(x) x * x).ToArray
        Return 0
    End Function
End Class
