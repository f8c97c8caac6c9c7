' Resets and seeds the global model, material and load data before a transfer between Revit and
' the analysis side. It also reads optional default files from the application's startup folder
' and works on the open Revit document through Command.rvtDoc. SetVariables drives a run: for an
' RCBuilding transfer it clears earlier extraction results, fixes DCODE to AS3600 and UNITS to 0,
' sizes the load case and combination arrays, and fills Material with hard-coded defaults. The
' form3.1st, lcaselabel.1st and loadcominfac.1st readers may then overwrite those defaults. The
' material setters act only for AS3600 with UNITS 0, and the readers only for AS3600, so the order
' of those assignments matters. Small geometry helpers merge near-duplicate points, drop collinear
' section corners and test for rectangles with the shared ZERO tolerance, while the Revit helpers
' delete levels, elements and load cases, find levels by elevation and load a round column family.
Imports System
Imports System.Math
Imports System.IO
Imports System.Windows.Forms
Imports System.Configuration
Imports System.Drawing
Imports System.ComponentModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.Events

Module Module_ModelSettings

    ''' <summary>
    ''' For RCBuilding the extracted model is cleared and DCODE fixed before any material call. The
    ''' SetMaterialProperties_SLABS4 calls here run before UNITS is set below, so they fill Material
    ''' only when UNITS already holds 0 from an earlier call. Any other itype gets only UNITS and
    ''' DATA_DIR.
    ''' </summary>
    Public Sub SetVariables(ByVal itype As ExportImportType)

        'itype is used to differentiate whether 1-setting for Revit to Branorio
        'itype is used to differentiate whether 0-setting for Branorio to Revit
        If itype = ExportImportType.RCBuilding Then
            MakeZero()
            ' Runs before the material and load arrays are rebuilt, so element arrays and counts
            ' from a previous extraction start the new run empty.
            ClearExtractedModelInfo() '1 May 2014
            ModelInfo.InitializeValue()
            ' Set before SetMaterialProperties_SLABS4 because that routine, and the default-file
            ' readers it calls, do nothing unless DCODE is AS3600.
            DCODE = DesignCode.AS3600
            SetMaterialProperties_SLABS4()
        End If

        ' A SLAB4 run keeps DCODE and the extracted model as they are; its material defaults are
        ' reapplied only if DCODE is already AS3600 and UNITS is 0.
        If itype = ExportImportType.SLAB4 Then
            SetMaterialProperties_SLABS4()

        End If

        ' Set for every itype, after the SLABS4 calls above but before the RCBuilding material and
        ' grid calls below, which both read UNITS.
        UNITS = 0 'set to Imperial Unit
        If itype = ExportImportType.RCBuilding Then
            ' This re-dims Material.LoadCaseLabels, LoadCombLabels and LoadCombFactors and blanks
            ' entries 1 to the maximum, so it runs before SetMaterialProperties_RCBUILDING fills
            ' them from the defaults and the settings files.
            SetLoadCombinationAndLoadCase(LCASE_MAX_RCBuilding)
            ' With DCODE at AS3600 and UNITS at 0 the whole default block runs, re-sizing the load
            ' arrays again to LCASE_MAX_RCBuilding and then applying the default files.
            SetMaterialProperties_RCBUILDING()
            ' Takes the imperial branch because UNITS was just set to 0, so the grid sizes then
            ' depend only on UNITS_LENGTH.
            SetGridSize()
        End If

        ' DATA_DIR survives between calls and is resolved only while it is empty;
        ' Update_DIR_FILE_NAME also sets it from a chosen file path.
        If DATA_DIR = "" Then
            Try
                ' The loop keeps only the last line read, so a one-line data_dir.1st supplies the
                ' directory. Any exception, such as a missing file, falls back to the Data folder
                ' beside the executable.
                Dim sr As StreamReader = New StreamReader(Application.StartupPath + "\data_dir.1st")
                Do
                    DATA_DIR = sr.ReadLine()
                Loop Until sr.EndOfStream
                sr.Close()
            Catch E As Exception
                DATA_DIR = Application.StartupPath + "\Data"
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Reads the load-case capacity for an RCBuilding file: the line after a line equal to
    ''' LCASE_MAX_Index holds an index 0 to 5 that maps to 20, 30, 40, 60, 80 or 100 load cases.
    ''' Both ByRef outputs and the global LCASE_MAX_RCBuilding end up with the same count. Example:
    ''' an index line of 3 gives LCASE_MAX = 60, and later array sizing uses 60.
    ''' </summary>
    Public Sub Update_LcaseMax_Building(ByVal fn As String,
                    ByRef LCASE_MAX As Integer,
                    ByRef LCASE_MAX_FromCurrentFile As Integer)

        ' Starting from the current global means a file without the marker, or with an index
        ' outside 0 to 5, leaves the count unchanged.
        LCASE_MAX = LCASE_MAX_RCBuilding

        LCASE_MAX_FromCurrentFile = LCASE_MAX_RCBuilding

        Using sr = New StreamReader(fn)
            Dim IsLcaseMaxFound As Integer = 0
            ' The marker test runs before the end-of-stream test, so a marker on the last line
            ' still counts as found even though no index line follows it.
            Do
                Dim s = Trim(sr.ReadLine)
                If s = "LCASE_MAX_Index" Then
                    IsLcaseMaxFound = 1
                    Exit Do
                End If

            Loop Until sr.EndOfStream

            'Count the number of available loadcases in each of the files
            If IsLcaseMaxFound = 1 Then
                ' Implicit String to Integer conversion; text that is not a whole number raises an
                ' exception, and the Using block still closes the file.
                Dim lcaseIndex As Integer = sr.ReadLine
                If lcaseIndex = 0 Then LCASE_MAX = 20
                If lcaseIndex = 1 Then LCASE_MAX = 30
                If lcaseIndex = 2 Then LCASE_MAX = 40
                If lcaseIndex = 3 Then LCASE_MAX = 60
                If lcaseIndex = 4 Then LCASE_MAX = 80
                If lcaseIndex = 5 Then LCASE_MAX = 100

            End If

        End Using
        LCASE_MAX_FromCurrentFile = LCASE_MAX
        ' Writing back to the global makes SetLoadCombinationAndLoadCase and
        ' SetMaterialProperties_RCBUILDING size their arrays to this file's count.
        LCASE_MAX_RCBuilding = LCASE_MAX_FromCurrentFile

    End Sub

    ''' <summary>
    ''' Sizes the unqualified load arrays and their Material counterparts to N+1 slots, where N is
    ''' LCASE_MAX_VALUE converted from Single to an integer bound. ReDim without Preserve discards
    ''' old contents; the loops never touch index 0, so data lives in 1 to N. Only the Material
    ''' arrays are blanked explicitly, while the unqualified ones keep what ReDim gives, Nothing for
    ''' strings and 0 for numbers.
    ''' </summary>
    Public Sub SetLoadCombinationAndLoadCase(ByVal LCASE_MAX_VALUE As Single)
        'Load set for initialization
        ReDim LoadCaseLabels(LCASE_MAX_VALUE)
        ReDim Material.LoadCaseLabels(LCASE_MAX_VALUE)
        For ilc As Integer = 1 To LCASE_MAX_VALUE
            Material.LoadCaseLabels(ilc) = ""
        Next ilc
        ReDim LoadCombLabels(LCASE_MAX_VALUE)
        ReDim Material.LoadCombLabels(LCASE_MAX_VALUE)
        For ilc As Integer = 1 To LCASE_MAX_VALUE
            Material.LoadCombLabels(ilc) = ""
        Next ilc

        ' An N by N table where the first index selects a load combination and the second a load
        ' case, as the defaults in SetMaterialProperties_RCBUILDING show.
        ReDim LoadCombFactors(LCASE_MAX_VALUE, LCASE_MAX_VALUE)
        ReDim Material.LoadCombFactors(LCASE_MAX_VALUE, LCASE_MAX_VALUE)
        For ilc1 As Integer = 1 To LCASE_MAX_VALUE
            For ilc2 As Integer = 1 To LCASE_MAX_VALUE
                Material.LoadCombFactors(ilc1, ilc2) = 0.0
            Next ilc2
        Next ilc1

    End Sub


    ''' <summary>
    ''' Resets the extracted Revit model data. Each array is cleared only when its counter is above
    ''' 0, and the counter is then set to 0 regardless. Array.Clear resets elements to default
    ''' values but keeps each array's length, so a later extraction can reuse the storage.
    ''' FILE_NAME, DIR_FILE_NAME and the warning text box are reset as well; DATA_DIR is kept.
    ''' </summary>
    Public Sub ClearExtractedModelInfo()
        'this subroutine is very important to avoid un-updated model due to the failure like Revit
        'being an ongoing session and user close the *.rvt file. 

        'One important note is: do not include model information from  MEP links / Terrain Links
        'keep these informations extracted from the linked file(already loaded).
        If nAvailableMaterialConcreteType > 0 Then
            ' Array.Clear raises an exception when given Nothing, so the counter guard keeps it
            ' away from arrays that hold no entries.
            Array.Clear(AvailableMaterialConcreteType, 0, AvailableMaterialConcreteType.Length)
        End If
        nAvailableMaterialConcreteType = 0

        If nAvailableFloorType > 0 Then
            Array.Clear(AvailableFloorType, 0, AvailableFloorType.Length)
        End If
        nAvailableFloorType = 0

        If nAvailableWallType > 0 Then
            Array.Clear(AvailableWallType, 0, AvailableWallType.Length)
        End If
        nAvailableWallType = 0

        If nAvailableColumnType > 0 Then
            Array.Clear(AvailableColumnType, 0, AvailableColumnType.Length)
        End If
        nAvailableColumnType = 0

        If nAvailableBeamType > 0 Then
            Array.Clear(AvailableBeamType, 0, AvailableBeamType.Length)
        End If
        nAvailableBeamType = 0

        If nAvailableLineloadType > 0 Then
            Array.Clear(AvailableLineloadType, 0, AvailableLineloadType.Length)
        End If
        nAvailableLineloadType = 0

        If nAvailablePointloadType > 0 Then
            Array.Clear(AvailablePointloadType, 0, AvailablePointloadType.Length)
        End If
        nAvailablePointloadType = 0

        If nAvailableArealoadType > 0 Then
            Array.Clear(AvailableArealoadType, 0, AvailableArealoadType.Length)
        End If
        nAvailableArealoadType = 0


        ' Both column symbol references are set to Nothing so that no reference from a previously
        ' open document remains.
        iColumnSymbolType_RectangularShape = Nothing
        iColumnSymbolType_CircularShape = Nothing

        ' These type counts are zeroed without any Array.Clear.
        NBEAM_TYPE = 0
        NSLAB_TYPE = 0
        NWALL_TYPE = 0
        NCOL_TYPE = 0

        ' The per-category error counters are zeroed only when Errorlist has entries; with an
        ' empty list they keep their current values.
        If Errorlist.Count > 0 Then
            Errorlist.Clear()
            Nerror_Slab = 0
            Nerror_Beam = 0
            Nerror_Column = 0
            Nerror_Wall = 0
            Nerror_Pointload = 0
            Nerror_Lineload = 0
            Nerror_Areaload = 0
        End If

        'Model information on the lines?
        If NGEOMETRYLINEGROUP > 0 Then
            Array.Clear(GEOMETRYLINEGROUPS, 0, GEOMETRYLINEGROUPS.Length)
        End If
        NGEOMETRYLINEGROUP = 0

        If NSLABGEOMETRYLINEGROUP > 0 Then
            Array.Clear(SLABGEOMETRYLINEGROUP, 0, SLABGEOMETRYLINEGROUP.Length)
        End If
        NSLABGEOMETRYLINEGROUP = 0

        If NSLABGEOMETRYLINE > 0 Then
            Array.Clear(SLABGEOMETRYLINES, 0, SLABGEOMETRYLINES.Length)
        End If
        NSLABGEOMETRYLINE = 0

        'Model information on the Revit Levels?
        If NLEVEL > 0 Then
            Array.Clear(LEVELS, 0, LEVELS.Length)
        End If
        NLEVEL = 0

        'Model information on openings?
        If NDoorWindow > 0 Then
            Array.Clear(DoorWindow, 0, DoorWindow.Length)
        End If
        NDoorWindow = 0


        'Delete element types and instances data?
        If NSLAB > 0 Then
            Array.Clear(SLABS, 0, SLABS.Length)
        End If
        NSLAB = 0

        If NBEAM > 0 Then
            Array.Clear(BEAMS, 0, BEAMS.Length)
        End If
        NBEAM = 0

        If NWALL > 0 Then
            Array.Clear(WALLS, 0, WALLS.Length)
        End If
        NWALL = 0

        If NCOL > 0 Then
            Array.Clear(COLUMNS, 0, COLUMNS.Length)
        End If
        NCOL = 0

        If NLINELOAD > 0 Then
            Array.Clear(LINELOADS, 0, LINELOADS.Length)
        End If
        NLINELOAD = 0

        If NPOINTLOAD > 0 Then
            Array.Clear(POINTLOADS, 0, POINTLOADS.Length)
        End If
        NPOINTLOAD = 0

        If NMOMENTLOAD > 0 Then
            Array.Clear(MOMENTLOADS, 0, MOMENTLOADS.Length)
        End If
        NMOMENTLOAD = 0

        If NAREALOAD > 0 Then
            Array.Clear(AREALOADS, 0, AREALOADS.Length)
        End If
        NAREALOAD = 0

        ' Update_DIR_FILE_NAME sets these two names again; DATA_DIR is left alone, so SetVariables
        ' keeps the last directory.
        FILE_NAME = ""
        DIR_FILE_NAME = ""

        If NBuildingMaterialTypes > 0 Then
            Array.Clear(BuildingMaterialTypes, 0, BuildingMaterialTypes.Length)
        End If
        NBuildingMaterialTypes = 0

        'clear the warning data file content
        Form1.RichTextBox1.Clear()

    End Sub


    ''' <summary>
    ''' Fills Grid(1) to Grid(8) from UNITS and UNITS_LENGTH and leaves Grid(0) untouched. The fine
    ''' x and y spacing is one tenth of the coarse spacing in imperial units and one thirtieth in
    ''' metric, for example 30000 and 1000 for millimetres.
    ''' </summary>
    Public Sub SetGridSize()
        'Set snap grid to coarse or fine eg. 1440 fine grid is divided into 4 sub-divisions of 360 coarse grid
        'gid(0)= No.
        'gid(1)= coarse grid 
        'gid(2)= fine grid - x direction
        'gid(3)= fine grid - y direction
        'gid(4)= angular subdivision (for rectangular grid)
        'gid(5)= fine grid - z direction
        'gid(6)= angular subdivision (for circular grid)
        'gid(7)= gridtype 0-rectangular, 1-circular
        'gid(8)= view index no.

        If UNITS = 1 Then
            ' Any UNITS_LENGTH other than m takes the millimetre sizes.
            If UNITS_LENGTH = "m" Then
                Grid(1) = 30 : Grid(2) = 1 : Grid(3) = 1
            Else 'mm
                Grid(1) = 30000 : Grid(2) = 1000 : Grid(3) = 1000
            End If
        Else 'Fps
            ' Any UNITS_LENGTH other than ft takes the inch sizes, 1000 coarse and 100 fine.
            If UNITS_LENGTH = "ft" Then
                Grid(1) = 100 : Grid(2) = 10 : Grid(3) = 10
            Else 'in
                Grid(1) = 1000 : Grid(2) = 100 : Grid(3) = 100
            End If
        End If
        ' The angular subdivisions, z spacing, grid type and view index are zeroed, so every call
        ' leaves a rectangular grid (type 0).
        Grid(4) = 0
        Grid(5) = 0 'fine grid - z direction
        Grid(6) = 0
        Grid(7) = 0
        Grid(8) = 0

    End Sub

    ''' <summary>
    ''' Centres frmTarget over frm by offsetting it by half the size difference. Example: frm 800
    ''' wide at Left 100 and frmTarget 300 wide gives Left 100 + 250 = 350. A target larger than frm
    ''' gets a negative offset and overhangs both sides equally. The / operator yields a Double that
    ''' VB rounds when storing it into the Integer Left and Top.
    ''' </summary>
    Public Sub CentreingForm(ByRef frmTarget As System.Windows.Forms.Form, ByVal frm As System.Windows.Forms.Form)

        Dim w1, h1, w2, h2 As Integer

        'centreing the form frmtest in form1
        w1 = frm.Width
        h1 = frm.Height
        w2 = frmTarget.Width
        h2 = frmTarget.Height
        frmTarget.Left = frm.Left + (w1 - w2) / 2
        frmTarget.Top = frm.Top + (h1 - h2) / 2

    End Sub

    ''' <summary>
    ''' Same centring against the primary screen's working area, adding its Left and Top so the form
    ''' stays clear of a taskbar docked on the left or top.
    ''' </summary>
    Public Sub CentreingForm(ByRef frmTarget As System.Windows.Forms.Form)

        Dim w, h, w2, h2 As Integer

        w = Screen.PrimaryScreen.WorkingArea.Width
        h = Screen.PrimaryScreen.WorkingArea.Height
        w2 = frmTarget.Width
        h2 = frmTarget.Height
        frmTarget.Left = Screen.PrimaryScreen.WorkingArea.Left + (w - w2) / 2
        frmTarget.Top = Screen.PrimaryScreen.WorkingArea.Top + (h - h2) / 2

    End Sub

    ''' <summary>
    ''' Converts progress i of iMax to a whole percentage, for example 1 of 3 gives 33.33, stored as
    ''' 33. Expects iMax above 0 and i from 0 to iMax, with the bar's Minimum and Maximum covering 0
    ''' to 100, because the Value property raises an exception for values outside its range.
    ''' </summary>
    Public Sub ProgressBarUpdate(ByVal i As Integer, ByVal iMax As Integer, ByRef iprogressbar As Windows.Forms.ProgressBar)

        iprogressbar.Value = i / iMax * 100 ' Setting current value

    End Sub
    ''' <summary>
    ''' Appends (x0, y0) to the zero-based array Pnode unless one of the first nP entries lies
    ''' within ZERO of it by get_distance_two_points. nP is the count, so slots 0 to nP-1 must exist
    ''' on entry. ReDim Preserve Pnode(nP) grows the array to nP+1 slots, and the new point goes in
    ''' the last one. Example: with nP = 2 a new point lands in Pnode(2) and nP becomes 3, while a
    ''' near-duplicate leaves both unchanged.
    ''' </summary>
    Public Sub InsertPoint2PointSet(ByRef nP As Integer, ByRef Pnode() As PointF, ByVal x0 As Single, ByVal y0 As Single)
        'Insert point (x0,y0) into Pnode if it is new to the pointset  (nP= no. of points in the polygon)

        Dim ifound As Integer = 0

        For i = 1 To nP
            ' Pnode(i - 1) is used because i runs from 1 while the array is zero-based.
            If get_distance_two_points(x0, y0, Pnode(i - 1).X, Pnode(i - 1).Y) <= ZERO Then
                ifound = 1
                Exit For
            End If
        Next i

        If ifound = 0 Then
            ReDim Preserve Pnode(nP)
            Pnode(nP).X = x0 : Pnode(nP).Y = y0
            nP = nP + 1
        End If

    End Sub

    ''' <summary>
    ''' Drops section corners that lie on a straight line between their neighbours. For each corner,
    ''' the shoelace expression over previous, current and next corner gives twice the triangle
    ''' area, and corners whose value is not above ZERO / 10 are removed. Every value is computed
    ''' from the original points before any removal, and sections with four or fewer corners are
    ''' left unchanged. Example: (0,0),(1,0),(2,0),(2,2),(0,2) gives 0 for (1,0), so four corners
    ''' remain and is_rectangle can then recognise the shape.
    ''' </summary>
    Public Sub SimplifyColumnSection(ByRef Pnode() As PointF, ByRef ncorner As Integer)
        'there are three points from Revit, they are almost one line. Remove second from the nodes list!
        'February 26th 2013
        If ncorner > 4 Then
            Dim areas = New List(Of Single)
            Dim nLast As Integer = ncorner - 1
            For i = 0 To nLast
                Dim area = 0.0
                ' Corner 0 uses the last corner as its previous neighbour, and the last corner
                ' uses corner 0 as its next, closing the outline.
                If i = 0 Then
                    area = Pnode(nLast).X * (Pnode(i).Y - Pnode(i + 1).Y) + _
                            Pnode(i).X * (Pnode(i + 1).Y - Pnode(nLast).Y) + _
                            Pnode(i + 1).X * (Pnode(nLast).Y - Pnode(i).Y)
                    area = Abs(area)
                    areas.Add(area)
                ElseIf i = nLast Then
                    area = Pnode(i - 1).X * (Pnode(i).Y - Pnode(0).Y) + _
                            Pnode(i).X * (Pnode(0).Y - Pnode(i - 1).Y) + _
                            Pnode(0).X * (Pnode(i - 1).Y - Pnode(i).Y)
                    area = Abs(area)
                    areas.Add(area)
                Else
                    area = Pnode(i - 1).X * (Pnode(i).Y - Pnode(i + 1).Y) + _
                            Pnode(i).X * (Pnode(i + 1).Y - Pnode(i - 1).Y) + _
                            Pnode(i + 1).X * (Pnode(i - 1).Y - Pnode(i).Y)
                    area = Abs(area)
                    areas.Add(area)
                End If
            Next i
            ' The originals are copied aside because Pnode is rebuilt from scratch below; Pnode
            ' must hold at least ncorner points for this copy.
            Dim _pnode2(ncorner - 1) As PointF
            Array.Copy(Pnode, _pnode2, _pnode2.Length)
            Pnode = Nothing
            ncorner = 0
            ' Kept corners stay in their original order. If every value falls within the
            ' tolerance, Pnode ends as Nothing and ncorner as 0.
            For i = 0 To nLast
                If areas(i) > ZERO / 10 Then
                    ncorner = ncorner + 1
                    ReDim Preserve Pnode(ncorner - 1)
                    Pnode(ncorner - 1) = _pnode2(i)
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Needs exactly four corners listed in order around the outline and tests for right angles at
    ''' corners 1, 2 and 3. In a closed quadrilateral with three right angles the fourth is also
    ''' right, so corner 0 is not tested. Example: (0,0),(2,0),(2,1),(0,1) passes. Any count other
    ''' than 4 returns False without reading Pnode.
    ''' </summary>
    Public Function is_rectangle(ByRef Pnode() As PointF, _
        ByRef ncorner As Integer) As Boolean
        'determine if this shape point definition is structured like a rectangle defination
        If ncorner <> 4 Then

            is_rectangle = False
        Else

            If is_orthogonal(Pnode(0), Pnode(1), Pnode(2)) And _
            is_orthogonal(Pnode(1), Pnode(2), Pnode(3)) And _
            is_orthogonal(Pnode(2), Pnode(3), Pnode(0)) Then
                is_rectangle = True
            Else
                is_rectangle = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Tests the dot product of B-A and B-C, which is zero when the corner at B is a right angle.
    ''' The product is not normalised, so the angular tolerance given by ZERO shrinks as the edges
    ''' grow longer. Example: A(0,0), B(2,0), C(2,1) gives 2*0 + 0*(-1) = 0, so True.
    ''' </summary>
    Public Function is_orthogonal(ByVal ptA As PointF, ByVal ptB As PointF, ByVal ptC As PointF) As Boolean
        'determine if two Vectors AB and BC are orthogonal

        If Abs((ptB.X - ptA.X) * (ptB.X - ptC.X) + (ptB.Y - ptA.Y) * _
            (ptB.Y - ptC.Y)) <= ZERO Then
            is_orthogonal = True
        Else
            is_orthogonal = False
        End If
    End Function


    ''' <summary>
    ''' Splits a full path at its last backslash into DATA_DIR (before it) and FILE_NAME (after it),
    ''' keeping the trimmed path in DIR_FILE_NAME. Example: C:\proj\a.txt has its last backslash at
    ''' position 8, giving DATA_DIR C:\proj and FILE_NAME a.txt. The path must contain a backslash,
    ''' since otherwise j stays 0 and Mid receives a length of -1, which raises an exception.
    ''' </summary>
    Public Sub Update_DIR_FILE_NAME(ByVal FileName As String)

        Dim i As Integer
        Dim j As Integer = 0

        FileName = LTrim(RTrim(FileName))
        For i = 1 To Len(FileName)
            ' Later matches overwrite earlier ones, so j ends at the position of the last
            ' backslash; Mid positions are 1-based.
            If Mid(FileName, i, 1) = "\" Then
                j = i
            End If
        Next i

        DIR_FILE_NAME = FileName
        DATA_DIR = Mid(FileName, 1, j - 1)
        FILE_NAME = Mid(FileName, j + 1, Len(FileName) - j)

    End Sub

    ''' <summary>
    ''' Fills Material with fixed defaults, then lets ReadMaterialDefaults,
    ''' ReadLoadCaseLabelDefaults_RCBuilding and ReadLoadCombinationDefaults_RCBuilding overwrite
    ''' them from files. Nothing changes unless DCODE is AS3600 and UNITS is 0. Stresses are held in
    ''' kPa, so 32000 is 32 MPa and 500000 is 500 MPa. The load arrays are re-dimensioned here to
    ''' LCASE_MAX_RCBuilding, which must be at least 5 for the default labels and factors to fit.
    ''' </summary>
    Public Sub SetMaterialProperties_RCBUILDING()

        If DCODE = DesignCode.AS3600 And UNITS = 0 Then
            Material.ConcreteFc = 32000 '(kPa)
            Material.ConcreteE = 30406000 '(kPa)
            Material.ConcreteNi = 0.2
            Material.ConcreteDensity = 2.5 '(tonne/m3)
            Material.ConcreteGravity = 9.81 '(N/m)
            Material.WeatherExposure = 0
            Material.SlabSteelGrade = 500000 '(kPa)
            Material.BeamSteelGrade = 500000 '(kPa)
            Material.SlabCoverAVG = 36.0 / 1000 '(meter)
            Material.SlabBarD = 12 '(mm)
            Material.BeamBarD = 24 '(mm)
            Material.SlabCoverAVG = 36 / 1000 '(meter),
            Material.SlabAstCompress = 2
            Material.BeamAstCompress = 2
            Material.BeamCover = 2

            Material.BasicAstTable = 0
            ' Ten rows of four values, zeroed here and filled by the Slab Basic Reinforcement
            ' Parameters section of form3.1st.
            ReDim Material.BasicAstTableValues(10, 4)
            For i = 1 To 10
                For j = 1 To 4
                    Material.BasicAstTableValues(i, j) = 0.0
                Next j
            Next i
            Material.BasicAstBtm = 0.0 '(mm2)
            Material.BasicAstTop = 0.0
            ' Index 6 gives BeamStiffFactor 4.0 via SetBeamStiffnessFactor. ReadMaterialDefaults
            ' may later replace the index from form3.1st and recompute the factor.
            Material.BeamStiffFactorIndex = 6
            SetBeamStiffnessFactor()
            Material.BeamTorsionInclude = 0
            Material.SlabShrinkageStrain = 0.00085 '(dimensionless)
            Material.BeamShrinkageStrain = 0.00085
            Material.SlabAstMinIncluded = 1
            Material.SlabAstMin = 1
            Material.BeamAstMin = 0
            Material.BeamIgross = 0
            Material.LoadCombMs = 2
            Material.LoadCombMs1 = 3
            Material.ReactionsMethod = 1
            Material.Relaxation = 2 'Parabolic Relaxation
            Material.IeffUpperLimit = 0.7

            Material.IeffMethod = 0
            Material.SlabOneWayFactor = 10 'one-way slab if aspect ratio >10
            Material.BandBeamsCompensation = 1
            Material.SoilContact = 0
            Material.SoilStiffness = 1000.0  '(kPa)
            Material.MxyInclude = 0
            ' Thirty rows of two factors, all zeroed; no routine in this module fills them.
            ReDim Material.SlabStiffFactors(30, 2)
            For i = 1 To 30
                For j = 1 To 2
                    Material.SlabStiffFactors(i, j) = 0
                Next j
            Next i
            Material.BeamShearSteel = 500.0 '(MPa)
            Material.BeamShearCover = 30.0                    '(mm)
            Material.BeamShearBar = 1
            Material.BeamShearEvenNoBars = 1
            Material.BeamShear08spacing = 1

            Material.PunchingShearSteel = 500.0 '(MPa)
            Material.PunchingShearBar = 1                     '(mm)
            Material.PunchingShearTopCover = 30.0
            Material.PunchingShearBtmCover = 30.0
            Material.PunchingShearIncludeMinMoment = 0

            Material.ColumnsAsPiles = 0
            Material.nPiles = 0
            ' Room for ten piles of five values each; the Column as Piles Parameters section
            ' writes one row per pile.
            ReDim Material.Piles(10, 5)
            For i = 1 To 10
                For j = 1 To 5
                    Material.Piles(i, j) = 0
                Next j
            Next i

            ' Per layer (first index), five values (second index) for up to three planes (third
            ' index). Plane 1 is read whenever the file section lists layers; planes 2 and 3 are
            ' read only when SoilSlope is 1.
            ReDim Material.SoilLayers(10, 5, 3)
            ReDim Material.SoilLayers_Form4(10, 5, 3)

            For i = 1 To 10
                For j = 1 To 5
                    For k = 1 To 3
                        Material.SoilLayers(i, j, k) = 0
                        Material.SoilLayers_Form4(i, j, k) = 0
                    Next k
                Next j
            Next i
            Material.nSoilLayers = 0
            ' One soil stiffness type per slab type, sized by NSlabType_Max.
            ReDim Material.SoilStiffType(NSlabType_Max)
            For i = 1 To NSlabType_Max
                Material.SoilStiffType(i) = 0
            Next i
            Material.SoilStiffModelling = 0
            Material.SoilAutoExcludeTension = 0

            Material.LoadCaseSelfWeight = 1
            ReDim Material.LoadCaseLabels(LCASE_MAX_RCBuilding)
            For i = 1 To LCASE_MAX_RCBuilding
                Material.LoadCaseLabels(i) = ""
            Next i
            Material.LoadCaseLabels(1) = "Dead Load"
            Material.LoadCaseLabels(2) = "Live Load"

            ' Unused RCBuilding entries get None, whereas the SLABS4 routine leaves them empty.
            ReDim Material.LoadCaseNature(LCASE_MAX_RCBuilding)
            For i = 1 To LCASE_MAX_RCBuilding
                Material.LoadCaseNature(i) = "None" 'Dead,Live, Eq1-Eq6, ect
            Next i
            Material.LoadCaseNature(1) = "Dead"
            Material.LoadCaseNature(2) = "Live"
            ReDim Material.LoadCombLabels(LCASE_MAX_RCBuilding)
            For i = 1 To LCASE_MAX_RCBuilding
                Material.LoadCombLabels(i) = ""
            Next i
            Material.LoadCombLabels(1) = "Strength: 1.2G+1.5Q"
            Material.LoadCombLabels(2) = "Long Term Deflections"
            Material.LoadCombLabels(3) = "Service Load: 1.0G+0.7Q"
            Material.LoadCombLabels(4) = "Service Load: 1.0G+1.0Q"
            Material.LoadCombLabels(5) = "Incremental Deflections"
            ' Only combination 1 starts flagged as part of the envelope.
            ReDim Material.LoadCombEnvelope(LCASE_MAX_RCBuilding)
            For i = 1 To LCASE_MAX_RCBuilding
                Material.LoadCombEnvelope(i) = 0
            Next i
            Material.LoadCombEnvelope(1) = 1
            ReDim Material.LoadCombFactors(LCASE_MAX_RCBuilding, LCASE_MAX_RCBuilding)
            For i = 1 To LCASE_MAX_RCBuilding
                For j = 1 To LCASE_MAX_RCBuilding
                    Material.LoadCombFactors(i, j) = 0.0
                Next j
            Next i
            ' Row is the combination and column the load case. Row 1 gives 1.2 x case 1 (Dead) +
            ' 1.5 x case 2 (Live), matching label 1, and row 3 gives 1.0 x Dead + 0.7 x Live,
            ' matching label 3.
            Material.LoadCombFactors(1, 1) = 1.2
            Material.LoadCombFactors(1, 2) = 1.5
            Material.LoadCombFactors(2, 1) = 2.4
            Material.LoadCombFactors(2, 2) = 1.26
            Material.LoadCombFactors(3, 1) = 1.0
            Material.LoadCombFactors(3, 2) = 0.7
            Material.LoadCombFactors(4, 1) = 1.0
            Material.LoadCombFactors(4, 2) = 1.0
            Material.LoadCombFactors(5, 1) = 1.4
            Material.LoadCombFactors(5, 2) = 1.26

            Material.SmoothM = 0


            ' The readers run last so file values override the hard-coded ones; the two load
            ' readers depend on the arrays just sized to LCASE_MAX_RCBuilding.
            ReadMaterialDefaults()
            ReadLoadCaseLabelDefaults_RCBuilding()
            ReadLoadCombinationDefaults_RCBuilding()

        End If
    End Sub

    ''' <summary>
    ''' Same defaults as SetMaterialProperties_RCBUILDING, but the load arrays are sized to
    ''' LCASE_MAX_SLABS4, unused load case natures are left empty and the SLABS4 load readers
    ''' follow. SetVariables calls it for both RCBuilding and SLAB4 runs; for RCBuilding the later
    ''' RCBUILDING call re-dimensions and refills the load arrays.
    ''' </summary>
    Public Sub SetMaterialProperties_SLABS4()

        If DCODE = DesignCode.AS3600 And UNITS = 0 Then
            Material.ConcreteFc = 32000 '(kPa)
            Material.ConcreteE = 30406000 '(kPa)
            Material.ConcreteNi = 0.2
            Material.ConcreteDensity = 2.5 '(tonne/m3)
            Material.ConcreteGravity = 9.81 '(N/m)
            Material.WeatherExposure = 0
            Material.SlabSteelGrade = 500000 '(kPa)
            Material.BeamSteelGrade = 500000 '(kPa)
            Material.SlabCoverAVG = 36.0 / 1000 '(meter)
            Material.SlabBarD = 12 '(mm)
            Material.BeamBarD = 24 '(mm)
            Material.SlabCoverAVG = 36 / 1000 '(meter),
            Material.SlabAstCompress = 2
            Material.BeamAstCompress = 2
            Material.BeamCover = 2

            Material.BasicAstTable = 0
            ReDim Material.BasicAstTableValues(10, 4)
            For i = 1 To 10
                For j = 1 To 4
                    Material.BasicAstTableValues(i, j) = 0.0
                Next j
            Next i
            Material.BasicAstBtm = 0.0 '(mm2)
            Material.BasicAstTop = 0.0
            Material.BeamStiffFactorIndex = 6
            SetBeamStiffnessFactor()
            Material.BeamTorsionInclude = 0
            Material.SlabShrinkageStrain = 0.00085 '(dimensionless)
            Material.BeamShrinkageStrain = 0.00085
            Material.SlabAstMinIncluded = 1
            Material.SlabAstMin = 1
            Material.BeamAstMin = 0
            Material.BeamIgross = 0
            Material.LoadCombMs = 2
            Material.LoadCombMs1 = 3
            Material.ReactionsMethod = 1
            Material.Relaxation = 2 'Parabolic Relaxation
            Material.IeffUpperLimit = 0.7

            Material.IeffMethod = 0
            Material.SlabOneWayFactor = 10 'one-way slab if aspect ratio >10
            Material.BandBeamsCompensation = 1
            Material.SoilContact = 0
            Material.SoilStiffness = 1000.0  '(kPa)
            Material.MxyInclude = 0
            ReDim Material.SlabStiffFactors(30, 2)
            For i = 1 To 30
                For j = 1 To 2
                    Material.SlabStiffFactors(i, j) = 0
                Next j
            Next i
            Material.BeamShearSteel = 500.0 '(MPa)
            Material.BeamShearCover = 30.0                    '(mm)
            Material.BeamShearBar = 1
            Material.BeamShearEvenNoBars = 1
            Material.BeamShear08spacing = 1

            Material.PunchingShearSteel = 500.0 '(MPa)
            Material.PunchingShearBar = 1                     '(mm)
            Material.PunchingShearTopCover = 30.0
            Material.PunchingShearBtmCover = 30.0
            Material.PunchingShearIncludeMinMoment = 0

            Material.ColumnsAsPiles = 0
            Material.nPiles = 0
            ReDim Material.Piles(10, 5)
            For i = 1 To 10
                For j = 1 To 5
                    Material.Piles(i, j) = 0
                Next j
            Next i

            ReDim Material.SoilLayers(10, 5, 3)
            ReDim Material.SoilLayers_Form4(10, 5, 3)

            For i = 1 To 10
                For j = 1 To 5
                    For k = 1 To 3
                        Material.SoilLayers(i, j, k) = 0
                        Material.SoilLayers_Form4(i, j, k) = 0
                    Next k
                Next j
            Next i
            Material.nSoilLayers = 0
            ReDim Material.SoilStiffType(NSlabType_Max)
            For i = 1 To NSlabType_Max
                Material.SoilStiffType(i) = 0
            Next i
            Material.SoilStiffModelling = 0
            Material.SoilAutoExcludeTension = 0

            Material.LoadCaseSelfWeight = 1
            ' LCASE_MAX_SLABS4 must be at least 5 for the default entries below to fit.
            ReDim Material.LoadCaseLabels(LCASE_MAX_SLABS4)
            For i = 1 To LCASE_MAX_SLABS4
                Material.LoadCaseLabels(i) = ""
            Next i
            Material.LoadCaseLabels(1) = "Dead Load"
            Material.LoadCaseLabels(2) = "Live Load"

            ReDim Material.LoadCaseNature(LCASE_MAX_SLABS4)
            For i = 1 To LCASE_MAX_SLABS4
                Material.LoadCaseNature(i) = ""  'Dead,Live, Eq1-Eq6, ect
            Next i
            Material.LoadCaseNature(1) = "Dead"
            Material.LoadCaseNature(2) = "Live"
            ReDim Material.LoadCombLabels(LCASE_MAX_SLABS4)
            For i = 1 To LCASE_MAX_SLABS4
                Material.LoadCombLabels(i) = ""
            Next i
            Material.LoadCombLabels(1) = "Strength: 1.2G+1.5Q"
            Material.LoadCombLabels(2) = "Long Term Deflections"
            Material.LoadCombLabels(3) = "Service Load: 1.0G+0.7Q"
            Material.LoadCombLabels(4) = "Service Load: 1.0G+1.0Q"
            Material.LoadCombLabels(5) = "Incremental Deflections"
            ReDim Material.LoadCombEnvelope(LCASE_MAX_SLABS4)
            For i = 1 To LCASE_MAX_SLABS4
                Material.LoadCombEnvelope(i) = 0
            Next i
            Material.LoadCombEnvelope(1) = 1
            ReDim Material.LoadCombFactors(LCASE_MAX_SLABS4, LCASE_MAX_SLABS4)
            For i = 1 To LCASE_MAX_SLABS4
                For j = 1 To LCASE_MAX_SLABS4
                    Material.LoadCombFactors(i, j) = 0.0
                Next j
            Next i
            Material.LoadCombFactors(1, 1) = 1.2
            Material.LoadCombFactors(1, 2) = 1.5
            Material.LoadCombFactors(2, 1) = 2.4
            Material.LoadCombFactors(2, 2) = 1.26
            Material.LoadCombFactors(3, 1) = 1.0
            Material.LoadCombFactors(3, 2) = 0.7
            Material.LoadCombFactors(4, 1) = 1.0
            Material.LoadCombFactors(4, 2) = 1.0
            Material.LoadCombFactors(5, 1) = 1.4
            Material.LoadCombFactors(5, 2) = 1.26

            Material.SmoothM = 0

            ' The file readers override the defaults set above, and the load readers index up to
            ' LCASE_MAX_SLABS4.
            ReadMaterialDefaults()
            ReadLoadCaseLabelDefaults_SLABS4()
            ReadLoadCombinationDefaults_SLABS4()

        End If
    End Sub

    ''' <summary>
    ''' Overrides Material defaults from form3.1st in the startup folder. The file is reopened for
    ''' each section and scanned from the top for that section's heading line, so sections may
    ''' appear in any order, and a missing section leaves its defaults alone. Values then follow one
    ''' per line in a fixed order, converted implicitly from text; a line that does not convert
    ''' raises an exception this routine does not catch. A heading on the very last line counts as
    ''' missing, because the end-of-stream test follows each read.
    ''' </summary>
    Public Sub ReadMaterialDefaults()

        'reading the form3 default values, if file exist
        Dim s1, s2, main_file_name As String
        Dim str() As String
        Dim F_value As Single

        main_file_name = Application.StartupPath & "\form3.1st"
        If Not File.Exists(main_file_name) Then Exit Sub
        If Not DCODE = DesignCode.AS3600 Then Exit Sub

        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Text Box"
            If ifound = 0 Then
                ' Text Box values are scaled to the stored units: ConcreteE by 1,000,000, steel
                ' grades by 1000 (500 becomes 500000 kPa), and the slab cover divided by 1000 (36
                ' becomes 0.036 m).
                F_value = sr.ReadLine : Material.ConcreteE = F_value * 1000 * 1000
                F_value = sr.ReadLine : Material.ConcreteNi = F_value
                F_value = sr.ReadLine : Material.ConcreteDensity = F_value
                F_value = sr.ReadLine : Material.SlabSteelGrade = F_value * 1000
                F_value = sr.ReadLine : Material.BasicAstBtm = F_value '(mm2)
                F_value = sr.ReadLine : Material.SlabShrinkageStrain = F_value
                F_value = sr.ReadLine : Material.SlabBarD = F_value '(mm)
                F_value = sr.ReadLine : Material.SlabCoverAVG = F_value / 1000
                F_value = sr.ReadLine : Material.BeamSteelGrade = F_value * 1000
                F_value = sr.ReadLine : Material.BeamBarD = F_value
                F_value = sr.ReadLine : Material.BeamShrinkageStrain = F_value
                F_value = sr.ReadLine : Material.IeffUpperLimit = F_value
                F_value = sr.ReadLine : Material.BasicAstTop = F_value
            End If
        End Using
        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Combo Box"
            If ifound = 0 Then

                ' Combo Box entries are list indices. Index 0 to 5 selects fc from 20000 to 65000
                ' kPa, and any other value keeps the earlier fc; for example, 2 gives 32000.
                F_value = sr.ReadLine
                If F_value = 0.0 Then Material.ConcreteFc = 20000
                If F_value = 1.0 Then Material.ConcreteFc = 25000
                If F_value = 2.0 Then Material.ConcreteFc = 32000
                If F_value = 3.0 Then Material.ConcreteFc = 40000
                If F_value = 4.0 Then Material.ConcreteFc = 50000
                If F_value = 5.0 Then Material.ConcreteFc = 65000

                F_value = sr.ReadLine : Material.SlabAstCompress = F_value
                F_value = sr.ReadLine : Material.BeamCover = F_value
                F_value = sr.ReadLine : Material.BeamAstCompress = F_value
                ' SetBeamStiffnessFactor runs straight after so BeamStiffFactor matches the new
                ' index, with an out-of-range index reset to 6.
                F_value = sr.ReadLine : Material.BeamStiffFactorIndex = F_value : SetBeamStiffnessFactor()
                F_value = sr.ReadLine : Material.LoadCombMs = F_value
                F_value = sr.ReadLine : Material.LoadCombMs1 = F_value
                F_value = sr.ReadLine : Material.IeffMethod = F_value
                F_value = sr.ReadLine : Material.Relaxation = F_value
                F_value = sr.ReadLine : Material.WeatherExposure = F_value
                F_value = sr.ReadLine : Material.SlabAstMin = F_value
                F_value = sr.ReadLine : Material.BeamAstMin = F_value
                F_value = sr.ReadLine : Material.SlabOneWayFactor = F_value

            End If
        End Using
        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Checked Box"
            If ifound = 0 Then
                ' Checked Box values are flags, read as eight lines in the order assigned here.
                F_value = sr.ReadLine : Material.BasicAstTable = F_value
                F_value = sr.ReadLine : Material.BeamTorsionInclude = F_value
                F_value = sr.ReadLine : Material.SoilContact = F_value
                F_value = sr.ReadLine : Material.BeamIgross = F_value
                F_value = sr.ReadLine : Material.ColumnsAsPiles = F_value
                F_value = sr.ReadLine : Material.SlabAstMinIncluded = F_value
                F_value = sr.ReadLine : Material.BandBeamsCompensation = F_value
                F_value = sr.ReadLine : Material.MxyInclude = F_value
            End If
        End Using

        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Punching Shear Parameters"
            If ifound = 0 Then
                'Punching shear parameter
                Material.PunchingShearSteel = sr.ReadLine
                Material.PunchingShearBar = CSng(sr.ReadLine)
                Material.PunchingShearTopCover = sr.ReadLine
                Material.PunchingShearBtmCover = sr.ReadLine
                Material.PunchingShearIncludeMinMoment = sr.ReadLine
            End If
        End Using

        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Beam Shear Design Parameters"
            If ifound = 0 Then
                ' Lines in order: steel, cover, bar and the even-number-of-bars flag. Each
                ' constant assigned first is replaced by the next line read, and
                ' BeamShear08spacing is not in the file, so it keeps its default.
                Material.BeamShearSteel = 500
                Material.BeamShearSteel = sr.ReadLine : Material.BeamShearCover = "60" : Material.BeamShearCover = sr.ReadLine
                Material.BeamShearBar = 0 : Material.BeamShearBar = CSng(sr.ReadLine)
                Material.BeamShearEvenNoBars = 0 : Material.BeamShearEvenNoBars = CSng(sr.ReadLine)
            End If
        End Using
        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Column as Piles Parameters"
            If ifound = 0 Then
                ' The line right after the heading is skipped. The next holds the pile count, then
                ' comes one comma-separated line of five values per pile. Piles has ten rows, so
                ' the count must not exceed 10.
                s1 = sr.ReadLine
                Material.nPiles = CSng(sr.ReadLine)
                If Material.nPiles <> 0 Then
                    For icolumn = 1 To Material.nPiles
                        str = Trim(sr.ReadLine).Split(",")
                        Material.Piles(icolumn, 1) = str(0)
                        Material.Piles(icolumn, 2) = str(1)
                        Material.Piles(icolumn, 3) = str(2)
                        Material.Piles(icolumn, 4) = str(3)
                        Material.Piles(icolumn, 5) = str(4)
                    Next icolumn
                End If
            End If
        End Using
        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Slab on Ground Parameters"
            If ifound = 0 Then
                ' After two skipped lines come SoilSlope, SoilGradient and nSoilLayers, then six
                ' slope values as three x,y pairs and three equivalent stiffnesses. Next is one
                ' five-value line per layer for plane 1. Two further blocks of nSoilLayers lines
                ' for planes 2 and 3 follow only when SoilSlope is 1. nSoilLayers must not exceed
                ' 10.
                s1 = sr.ReadLine
                s1 = sr.ReadLine
                Material.SoilSlope = CSng(sr.ReadLine)
                Material.SoilGradient = sr.ReadLine
                Material.nSoilLayers = CSng(sr.ReadLine)
                str = Trim(sr.ReadLine).Split(",")
                Material.SoilX1slp = str(0)
                Material.SoilY1slp = str(1)
                Material.SoilX2slp = str(2)
                Material.SoilY2slp = str(3)
                Material.SoilX3slp = str(4)
                Material.SoilY3slp = str(5)

                str = Trim(sr.ReadLine).Split(",")
                Material.SoilEqstiff1 = str(0)
                Material.SoilEqstiff2 = str(1)
                Material.SoilEqstiff3 = str(2)

                If Material.nSoilLayers <> 0 Then
                    For ilayer = 1 To Material.nSoilLayers
                        str = Trim(sr.ReadLine).Split(",")
                        Material.SoilLayers(ilayer, 1, 1) = str(0)
                        Material.SoilLayers(ilayer, 2, 1) = str(1)
                        Material.SoilLayers(ilayer, 3, 1) = str(2)
                        Material.SoilLayers(ilayer, 4, 1) = str(3)
                        Material.SoilLayers(ilayer, 5, 1) = str(4)
                    Next ilayer

                    If Material.SoilSlope = 1 Then
                        For ilayer = 1 To Material.nSoilLayers
                            str = Trim(sr.ReadLine).Split(",")
                            Material.SoilLayers(ilayer, 1, 2) = str(0)
                            Material.SoilLayers(ilayer, 2, 2) = str(1)
                            Material.SoilLayers(ilayer, 3, 2) = str(2)
                            Material.SoilLayers(ilayer, 4, 2) = str(3)
                            Material.SoilLayers(ilayer, 5, 2) = str(4)
                        Next ilayer
                        For ilayer = 1 To Material.nSoilLayers
                            str = Trim(sr.ReadLine).Split(",")
                            Material.SoilLayers(ilayer, 1, 3) = str(0)
                            Material.SoilLayers(ilayer, 2, 3) = str(1)
                            Material.SoilLayers(ilayer, 3, 3) = str(2)
                            Material.SoilLayers(ilayer, 4, 3) = str(3)
                            Material.SoilLayers(ilayer, 5, 3) = str(4)

                        Next ilayer
                    End If
                End If

            End If
        End Using

        Using sr = New StreamReader(main_file_name)
            Dim ifound As Integer = 0
            Do
                s1 = LTrim(sr.ReadLine)
                If sr.EndOfStream Then
                    ifound = 1
                    Exit Do
                End If
            Loop Until s1 = "Slab Basic Reinforcement Parameters"
            If ifound = 0 Then
                ' After one skipped line, each row up to a line holding only # gives four
                ' comma-separated values taken after its first colon, stored in
                ' BasicAstTableValues(iii, 1 to 4). Example: a line A: 10,20,30,40 fills the
                ' current row with 10, 20, 30 and 40. At most ten rows fit, and a row without a
                ' colon reuses the text of the previous row.
                s1 = sr.ReadLine
                s2 = ""
                Dim iii As Integer = 0

                Do
                    s1 = sr.ReadLine
                    iii = iii + 1
                    If s1 <> "#" Then
                        For i = 1 To Len(s1)
                            If Mid(s1, i, 1) = ":" Then
                                s2 = Mid(s1, i + 1, Len(s1))
                                Exit For
                            End If
                        Next i
                        str = LTrim(s2).Split(",")
                        Material.BasicAstTableValues(iii, 1) = str(0)
                        Material.BasicAstTableValues(iii, 2) = str(1)
                        Material.BasicAstTableValues(iii, 3) = str(2)
                        Material.BasicAstTableValues(iii, 4) = str(3)
                    End If
                Loop Until s1 = "#"
            End If
        End Using

    End Sub

    Public Sub ReadLoadCaseLabelDefaults_RCBuilding()
        'If there exists a default load case label, then we shall read that data in:
        Dim s As String = Application.StartupPath & "\lcaselabel.1st"
        Dim F_value As String

        If Not File.Exists(s) Then Exit Sub
        If Not DCODE = DesignCode.AS3600 Then Exit Sub

        Using sr = New StreamReader(s)

            F_value = sr.ReadLine
            ' Implicit conversion of the second line; text that is not numeric raises an
            ' exception.
            Material.LoadCaseSelfWeight = sr.ReadLine

            For ilc = 1 To LCASE_MAX_RCBuilding
                F_value = sr.ReadLine
                Material.LoadCaseLabels(ilc) = F_value
            Next ilc
        End Using
    End Sub

    ''' <summary>
    ''' Same file and layout as the RCBuilding reader, but only LCASE_MAX_SLABS4 labels are read, so
    ''' that count decides how much of the shared file this run uses.
    ''' </summary>
    Public Sub ReadLoadCaseLabelDefaults_SLABS4()
        'If there exists a default load case label, then we shall read that data in:
        Dim s As String = Application.StartupPath & "\lcaselabel.1st"
        Dim F_value As String

        If Not File.Exists(s) Then Exit Sub
        If Not DCODE = DesignCode.AS3600 Then Exit Sub

        Using sr = New StreamReader(s)

            F_value = sr.ReadLine
            Material.LoadCaseSelfWeight = sr.ReadLine

            For ilc = 1 To LCASE_MAX_SLABS4
                F_value = sr.ReadLine
                Material.LoadCaseLabels(ilc) = F_value
            Next ilc
        End Using
    End Sub

    Public Sub ReadLoadCombinationDefaults_SLABS4()

        'If there exists a default Combination Data then think whether we will overwrite the existing data from
        'what it has beel store earlier (due to restoring earlier model profile?)
        'initialise the parameter
        Dim s2 As String
        Dim str As String
        Dim main_file_name As String

        main_file_name = Application.StartupPath + "\loadcominfac.1st"
        If Not File.Exists(main_file_name) Then Exit Sub
        If Not DCODE = DesignCode.AS3600 Then Exit Sub

        Using sr = New StreamReader(main_file_name)
            s2 = sr.ReadLine
            For i = 1 To LCASE_MAX_SLABS4
                str = sr.ReadLine
                Material.LoadCombLabels(i) = str
            Next i
            For i = 1 To LCASE_MAX_SLABS4
                str = sr.ReadLine
                ' Envelope flags are converted implicitly from the line text.
                Material.LoadCombEnvelope(i) = str
            Next i
            For j = 1 To LCASE_MAX_SLABS4
                For i = 1 To LCASE_MAX_SLABS4
                    str = sr.ReadLine
                    Material.LoadCombFactors(i, j) = CSng(str)
                Next i
            Next j
        End Using


    End Sub

    ''' <summary>
    ''' Same layout as the SLABS4 reader with N = LCASE_MAX_RCBuilding. The file name is shared, so
    ''' a file laid out for one N is split differently under the other.
    ''' </summary>
    Public Sub ReadLoadCombinationDefaults_RCBuilding()

        'If there exists a default Combination Data then think whether we will overwrite the existing data from
        'what it has beel store earlier (due to restoring earlier model profile?)
        'initialise the parameter
        Dim s2 As String
        Dim str As String

        Dim main_file_name As String = Application.StartupPath & "\loadcominfac.1st"
        If Not File.Exists(main_file_name) Then Exit Sub
        If Not DCODE = DesignCode.AS3600 Then Exit Sub

        Using sr = New StreamReader(main_file_name)
            s2 = sr.ReadLine
            For i = 1 To LCASE_MAX_RCBuilding
                str = sr.ReadLine
                Material.LoadCombLabels(i) = str
            Next i
            For i = 1 To LCASE_MAX_RCBuilding
                str = sr.ReadLine
                Material.LoadCombEnvelope(i) = str
            Next i
            For j = 1 To LCASE_MAX_RCBuilding
                For i = 1 To LCASE_MAX_RCBuilding
                    str = sr.ReadLine
                    Material.LoadCombFactors(i, j) = CSng(str)
                Next i
            Next j
        End Using


    End Sub

    ''' <summary>
    ''' Maps BeamStiffFactorIndex 0 to 8 onto the factors 1.0, 1.25, 1.5, 1.75, 2.0, 3.0, 4.0, 5.0
    ''' and 10. An index below 0 or above 8 is first reset to 6; for example, index 3 gives 1.75.
    ''' </summary>
    Public Sub SetBeamStiffnessFactor()

        '-------Moment of Inertia for Beams------------

        If Material.BeamStiffFactorIndex < 0 Or Material.BeamStiffFactorIndex > 8 Then
            Material.BeamStiffFactorIndex = 6
        End If
        If Material.BeamStiffFactorIndex = 0 Then
            Material.BeamStiffFactor = 1.0
        End If
        If Material.BeamStiffFactorIndex = 1 Then
            Material.BeamStiffFactor = 1.25
        End If
        If Material.BeamStiffFactorIndex = 2 Then
            Material.BeamStiffFactor = 1.5
        End If
        If Material.BeamStiffFactorIndex = 3 Then
            Material.BeamStiffFactor = 1.75
        End If
        If Material.BeamStiffFactorIndex = 4 Then
            Material.BeamStiffFactor = 2.0
        End If
        If Material.BeamStiffFactorIndex = 5 Then
            Material.BeamStiffFactor = 3.0
        End If
        If Material.BeamStiffFactorIndex = 6 Then
            Material.BeamStiffFactor = 4.0
        End If
        If Material.BeamStiffFactorIndex = 7 Then
            Material.BeamStiffFactor = 5.0
        End If
        If Material.BeamStiffFactorIndex = 8 Then
            Material.BeamStiffFactor = 10
        End If

    End Sub

    ''' <summary>
    ''' Deletes every level except those named exactly "Level 1" and "Level 2". Deleting needs an
    ''' open Revit transaction. A level that cannot be deleted is skipped silently.
    ''' </summary>
    Public Sub deleteAllLevels()
        ' ToElements builds the full list before the loop, so deleting levels inside it does not
        ' disturb the iteration. The name comparison is exact and case-sensitive.
        Dim levelElements As IList(Of Element) = (New FilteredElementCollector(Command.rvtDoc.Document)).OfClass(GetType(Level)).ToElements()
        Dim item As Element
        For Each item In levelElements
            Try
                Dim lvl As Level = CType(item, Level)
                If lvl IsNot Nothing AndAlso lvl.Name <> "Level 2" AndAlso lvl.Name <> "Level 1" Then
                    Command.rvtDoc.Document.Delete(lvl.Id)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Deletes floors, walls, family instances and beam systems by class, then two further
    ''' categories by their BuiltInCategory values. Each group is passed to Delete in one call, and
    ''' a failure in one group does not stop the later groups.
    ''' </summary>
    Public Sub deleteExistingRevitElements()
        ' remove existing elements
        _delete_filtered_elements_byType(GetType(Floor))
        _delete_filtered_elements_byType(GetType(Wall))
        _delete_filtered_elements_byType(GetType(FamilyInstance))
        _delete_filtered_elements_byType(GetType(BeamSystem))
        _delete_filtered_elements_byCategory(CType(-2009664, BuiltInCategory))
        _delete_filtered_elements_byCategory(CType(-2009662, BuiltInCategory))
    End Sub

    Private Sub _delete_filtered_elements_byType(ByVal etype As Type)
        ' All ids of the class go to Document.Delete in one call; if that call throws, the
        ' exception is swallowed and the routine returns.
        Dim els As IList(Of ElementId) = (New FilteredElementCollector(Command.rvtDoc.Document)).OfClass(etype).ToElementIds()
        Try
            Command.rvtDoc.Document.Delete(els)
        Catch ex As Exception
            'skip
        End Try
    End Sub

    Private Sub _delete_filtered_elements_byCategory(ByVal category As BuiltInCategory)
        ' Same as the class version but collected by category; a category with no elements passes
        ' an empty list.
        Dim els As IList(Of ElementId) = (New FilteredElementCollector(Command.rvtDoc.Document)).OfCategory(category).ToElementIds()
        Try
            Command.rvtDoc.Document.Delete(els)
        Catch ex As Exception
            'skip
        End Try
    End Sub

    ''' <summary>
    ''' Returns the id of the first level found whose Elevation is within ZERO of hh, or Nothing
    ''' when none matches. Level.Elevation is in Revit's internal length unit (feet), so hh must use
    ''' the same unit. With two levels at the same elevation, whichever the collector yields first
    ''' wins.
    ''' </summary>
    Public Function GetLevelIDValue(ByVal hh As Single) As ElementId
        Dim levelID As ElementId = Nothing
        Dim lvl As Level
        Dim levelSet As IList(Of Element)

        levelSet = New FilteredElementCollector(Command.rvtDoc.Document).OfClass(GetType(Level)).ToElements()
        ' OfClass(Level) guarantees each Element converts to Level in this For Each.
        For Each lvl In levelSet

            If lvl IsNot Nothing Then
                If Abs(lvl.Elevation - hh) <= ZERO Then
                    levelID = (lvl.Id)
                    Exit For
                End If
            End If
        Next

        Return levelID
    End Function

    ''' <summary>
    ''' Empty body; calling it has no effect.
    ''' </summary>
    Public Sub SetupProjectLoadCases()

    End Sub

    ''' <summary>
    ''' One failed delete ends the loop silently.
    ''' Only instances are collected, not element types.
    ''' </summary>
    Public Sub deleteAllloadcase_category()
        Dim lcaseFilter As New ElementCategoryFilter(CType(-2005210, BuiltInCategory))
        Dim lcases As IList(Of Element) = (New FilteredElementCollector(Command.rvtDoc.Document)).WherePasses(lcaseFilter).WhereElementIsNotElementType.ToElements


        Dim lcase As Element
        Try
            ' Deletions made before a failure are kept.
            For Each lcase In lcases
                Command.rvtDoc.Document.Delete(lcase.Id)
            Next
        Catch ex As Exception
            'Pass Do nothing!
        End Try
    End Sub
    ''' <summary>
    ''' Counts only slabs, columns, beams and walls; loads, openings and levels alone do not make a
    ''' model count as read.
    ''' </summary>
    Public Function isAnymodelSucceffulyRead() As Boolean
        If NSLAB + NCOL + NBEAM + NWALL > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function isAnyREVITModelsOpened() As Boolean
        Dim isOpenRvt As Boolean = False
        ' Decides from the document path's suffix, ignoring case. A project not yet saved to a
        ' .rvt path, or a family document ending in .rfa, gives False.
        If Command.rvtDoc.Document.PathName.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase) Then
            isOpenRvt = True
        End If
        Return isOpenRvt
    End Function

    ''' <summary>
    ''' Has no statements, so NLinks comes back unchanged.
    ''' </summary>
    Public Sub detectRvtLinkings(ByRef NLinks As Integer)
        'detect if there are RVT links and count if there are RVT links!
        
    End Sub

    ''' <summary>
    ''' Loads the Concrete-Round-Column family from the add-in folder when no placed column uses it.
    ''' Only placed column instances are inspected, so a family that is loaded but not placed still
    ''' leads to a load attempt. The current directory is switched to the executing assembly's
    ''' folder so the bare file name resolves beside the add-in, and that change stays in effect for
    ''' the rest of the process. A missing .rfa file is passed over without a message; loading
    ''' changes the document, so a Revit transaction must be open.
    ''' </summary>
    Public Sub CheckRoundColumnFamilyTypeExistorNot()

        Dim iflagroundfamily As Integer = 0
        getroundcolumn(Command.rvtDoc, iflagroundfamily)
        If iflagroundfamily = 0 Then
            Environment.CurrentDirectory = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().[Location])
            Dim filename As String
            filename = "Concrete-Round-Column.rfa"
            filename = Path.GetFullPath(filename)

            If [IO].File.Exists(filename) Then
                If Not Command.rvtDoc.Document.LoadFamilySymbol(filename,
                                    "") Then
                    MsgBox("Loading round column family symbol failed.", MsgBoxStyle.Critical)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Scans instances whose structural usage is Column and sets iflagroundfamily to 1 at the first
    ''' one whose family is named exactly Concrete-Round-Column, returning at once. The flag is
    ''' never set to 0 here, so the caller must initialise it.
    ''' </summary>
    Private Sub getroundcolumn(ByVal project As UIDocument, ByRef iflagroundfamily As Integer)
        Dim instanceFilter As New StructuralInstanceUsageFilter(StructuralInstanceUsage.Column)
        Dim columns As FilteredElementCollector = New FilteredElementCollector(project.Document)
        columns.WherePasses(instanceFilter)

        ' Grab the first found column
        Dim iterator As FilteredElementIterator = columns.GetElementIterator()
        ' Reset places the iterator before the first element, so MoveNext starts from the
        ' beginning.
        iterator.Reset()

        While iterator.MoveNext()
            ' TryCast with ?. yields Nothing for any element that is not a FamilyInstance, and the
            ' next test skips it.
            Dim symbol As FamilySymbol = TryCast(iterator.Current, FamilyInstance)?.Symbol

            If symbol IsNot Nothing AndAlso Not (symbol.Category Is Nothing) Then
                If symbol.Family.Name = "Concrete-Round-Column" Then
                    iflagroundfamily = 1

                    Return
                End If
            End If
        End While
    End Sub


End Module
