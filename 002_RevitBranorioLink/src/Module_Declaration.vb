' Holds the shared in-memory structural model built from Revit elements. It consists of fixed-size
' global arrays of levels, slabs, beams, walls, columns and loads, each paired with a counter of
' filled entries, plus unit labels, material settings and an import error list. The record
' structures carry plan coordinates, level links and materials, and a few of them derive values
' such as slab area, wall length, and outline centroid and bounds from their own corner arrays.
' Enums define the coded choices these records store, and three lookup functions turn load-nature
' and error codes into text and back. Because everything is module-level, any code that writes an
' array must keep its counter in step.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Math
Imports Autodesk.Revit.DB.SpatialElementBoundaryOptions
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Module Module_Declaration

    Public SHOW_FORM_TYPE As Integer = 0 '0: show form for taking user imput 
    ''' <summary>
    ''' Number of filled entries in DoorWindow. DoorWindow starts unallocated, so it must be ReDim'd
    ''' before any entry is written.
    ''' </summary>
    Public NDoorWindow As Integer = 0
    Public DoorWindow() As Wall_DoorWindow_structure

#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' Upper bound, not a count: the array below gets NSLABGEOMETRYLINEGROUP_Max + 1 slots, indices
    ''' 0 to 20000. The array is sized once when the module initialises, so changing this variable
    ''' later does not resize SLABGEOMETRYLINEGROUP.
    ''' </summary>
    Public NSLABGEOMETRYLINEGROUP_Max As Integer = 20000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public SLABGEOMETRYLINEGROUP(NSLABGEOMETRYLINEGROUP_Max) As SLABGEOMETRYLINEGROUP_Structure
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public NGEOMETRYLINEGROUPS_Max As Integer = 20000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUPS_Max) As GeometryLineGroup_Structure

#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' Filled-entry counts for SLABGEOMETRYLINEGROUP and GEOMETRYLINEGROUPS. An index above the
    ''' matching _Max bound throws IndexOutOfRangeException, so these must stay within it.
    ''' </summary>
    Public NSLABGEOMETRYLINEGROUP As Integer
    Public NGEOMETRYLINEGROUP As Integer
    Public Const NSlabGeometryLine_MAX As Integer = 50000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' Fixed at 50001 slots (0 to NSlabGeometryLine_MAX). NSLABGEOMETRYLINE below records how many
    ''' are in use.
    ''' </summary>
    Public SLABGEOMETRYLINES(NSlabGeometryLine_MAX) As SlabGeometryLine_Structure
    Public NSLABGEOMETRYLINE As Integer = 0

#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.

    ''' <summary>
    ''' Each element collection below follows the same pattern: a Const bound, an array declared
    ''' with that bound (bound + 1 slots), and a counter of used entries that starts at 0.
    ''' </summary>
    Public Const NLEVEL_MAX As Integer = 100
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public LEVELS(NLEVEL_MAX) As Level_Structure
    ''' <summary>
    ''' A second level array of the same size. Level_Structure compares by elevation, so Array.Sort
    ''' can order the entries here from lowest to highest.
    ''' </summary>
    Public rlevels_sort(NLEVEL_MAX) As Level_Structure
    Public NLEVEL As Integer = 0

#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Const NSLAB_MAX As Integer = 20000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public SLABS(NSLAB_MAX) As Slabs_Structure
    Public NSLAB As Integer = 0
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public SLAB_ON_GROUND As Integer
    Public Const NBEAM_MAX As Integer = 5000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public BEAMS(NBEAM_MAX) As Beams_Structure
    Public NBEAM As Integer = 0

    Public Const NWALL_MAX As Integer = 25000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public WALLS(NWALL_MAX) As Walls_Structure
    Public NWALL As Integer = 0
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Const NCOL_MAX As Integer = 30000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public COLUMNS(NCOL_MAX) As Cols_Structure
    Public NCOL As Integer = 0
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Const NLineLoad_MAX As Integer = 5000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public LINELOADS(NLineLoad_MAX) As LineLoad_Structure
    Public NLINELOAD As Integer = 0
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Const NPOINTLOAD_MAX As Integer = 4000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public POINTLOADS(NPOINTLOAD_MAX) As PointLoad_Structure
    Public NPOINTLOAD As Integer = 0
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Const NMOMENTLOAD_MAX As Integer = 10000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public MOMENTLOADS(NMOMENTLOAD_MAX) As MomentLoad_Structure
    Public NMOMENTLOAD As Integer = 0
#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' Module-level load-combination tables, left unallocated here. Material_structure has fields
    ''' with the same names and types, but they are separate storage, and each must be allocated on
    ''' its own.
    ''' </summary>
    Public LoadCombFactors(,) As Double
    Public LoadCombEnvelope() As Integer
    Public LoadCaseLabels() As String
    Public LoadCombLabels() As String
    Public LoadCaseSelfWeight As Integer

    Public Const NAREALOAD_MAX As Integer = 4000
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public AREALOADS(NAREALOAD_MAX) As AreaLoad_Structure
    Public NAREALOAD As Integer = 0

    ''' <summary>
    ''' Declared with bound 10, so it holds 11 integers, indices 0 to 10.
    ''' </summary>
    Public Grid(10) As Integer
    Public DATA_DIR As String = ""
    Public NSlabType_Max As Integer = 20
    ''' <summary>
    ''' LCASE_MAX_RCBuilding equals the twenty members of Basic_Load_Cases (LC1 to LC20, stored as 0
    ''' to 19).
    ''' </summary>
    Public LCASE_MAX_SLABS4 As Integer = 10
    Public LCASE_MAX_RCBuilding As Integer = 20
    Public UNITS_SECT_FACTOR As Integer
    Public UNITS_DEFLECTION_FACTOR As Integer
    Public UNITS_STRESS_FACTOR As Integer
    Public UNITS_1a, UNITS_2a, UNITS_3a, UNITS_4a, UNITS_5a As Integer
    Public UNITS_1b, UNITS_2b, UNITS_3b, UNITS_4b, UNITS_5b As Integer

#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.

    Public UNITS_LENGTH As String
    Public UNITS_SECTION As String
    Public UNITS_DEFLECTION As String
    Public UNITS_FORCE As String
    Public UNITS_MASS As String
    Public UNITS_M_BEAM As String
    Public UNITS_M_SLAB As String

    Public UNITS_LINE_LOAD As String
    Public UNITS_FLOOR_PRESSURE As String
    Public UNITS_STRESS As String
    Public UNITS_DENSITY As String
    Public UNITS_SELF_WEIGHT As String
    ''' <summary>
    ''' The exact number of metres in one international foot. Multiplying a length in feet by it
    ''' gives metres, e.g. 10 ft gives 3.048 m.
    ''' </summary>
    Public factor_Foot2Meter As Single = 0.3048
    Public factor_UnitWeight As Single = 0.3464369

    ''' <summary>
    ''' Never initialised here, so it holds 0 until some code assigns it.
    ''' </summary>
    Public ZERO As Single
    Public UNITS As Integer
    Public FRACTION As Integer

    Public FILE_NAME As String
    Public DIR_FILE_NAME As String

    Public Material As Material_structure
    Public DCODE As DesignCode

    Public ModelInfo As Model_Info
    ''' <summary>
    ''' Both forms are created by the module's initialiser, so the first access to any member of
    ''' this module constructs them.
    ''' </summary>
    Public Form1 As New MainForm
    Public Frm_CheckUpdate As New Form_CheckUpdate
    Public iFileInfo As System.IO.FileInfo
    Public iversionLatest As String

    Public SELECTED_LEVELINDEX As Integer = 0
    ''' <summary>
    ''' 21 rows by 4 columns of Single (indices 0 to 20 and 0 to 3).
    ''' </summary>
    Public iConcreteMaterialTypes(20, 3) As Single
    ''' <summary>
    ''' Sized with NBuildingMaterialTypes_Max although that constant is declared two lines below. VB
    ''' resolves constants regardless of declaration order, so the array gets 21 slots.
    ''' </summary>
    Public BuildingMaterialTypes(NBuildingMaterialTypes_Max) As ModelMaterialTypes_Structure
    Public NBuildingMaterialTypes As Integer = 0
    Public Const NBuildingMaterialTypes_Max As Integer = 20
    Public NBEAM_TYPE As Integer = 0
    Public NSLAB_TYPE As Integer = 0
    Public NWALL_TYPE As Integer = 0
    Public NCOL_TYPE As Integer = 0
    ''' <summary>
    ''' Each type table is 101 rows by 3 columns of strings (0 to 100, 0 to 2). The N..._TYPE
    ''' counters above hold the number of rows in use.
    ''' </summary>
    Public SLABS_TYPE(100, 2) As String
    Public WALLS_TYPE(100, 2) As String
    Public COLUMNS_TYPE(100, 2) As String
    Public BEAMS_TYPE(100, 2) As String
    Public CreatedFromBuilding As Boolean = False
    Public ImportDoorWindowType As Integer = 0
    Public latestVersionReleaseDate As Date = Nothing
    Public checkUpdateFormClosed As Integer = 0

    ''' <summary>
    ''' One ErrorList_Structure per reported element. The Nerror_* counters below are separate
    ''' fields and are not computed from this list.
    ''' </summary>
    Public Errorlist As New List(Of ErrorList_Structure)
    Public Nerror_Slab As Integer = 0
    Public Nerror_Beam As Integer = 0
    Public Nerror_Column As Integer = 0
    Public Nerror_Wall As Integer = 0
    Public Nerror_Pointload As Integer = 0
    Public Nerror_Lineload As Integer = 0
    Public Nerror_Areaload As Integer = 0
    ''' <summary>
    ''' Equals the number of ErrorDescription members, which are the codes 0 to 4 that
    ''' getErrorDescription turns into text.
    ''' </summary>
    Public Const NErrorDescription As Integer = 5
    Public useAnalytical As Boolean = True
    ''' <summary>
    ''' One door or window opening. CompareTo compares only x0, so Array.Sort or List.Sort orders
    ''' openings along x ascending. Openings with equal x0 get no defined relative order because
    ''' those sorts are unstable.
    ''' </summary>
    Public Structure Wall_DoorWindow_structure : Implements IComparable
        Public x0, y0 As Single
        Public x1, y1, z1 As Single
        Public x2, y2, z2 As Single
        Public type As Door_Window
        Public hostID As Integer
        Public width As Single
        Public height As Single
        Public leftBtmPoint As XYZ
        Public isDoor As Integer
        ''' <summary>
        ''' Outline points of the opening; nPointProfile gives how many are in use.
        ''' </summary>
        Public Profile As XYZ()
        Public nPointProfile As Integer
        Public iflag As Integer
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            ' CType unboxes obj, so comparing against an object of another type throws
            ' InvalidCastException.
            Dim other As Wall_DoorWindow_structure = CType(obj, Wall_DoorWindow_structure)
            Return Me.x0.CompareTo(other.x0)
        End Function

    End Structure
    ''' <summary>
    ''' A 2-D segment between two PointF endpoints, with a flag and a derived length.
    ''' </summary>
    Public Structure Segment
        Public P0, P1 As PointF
        Public Flag1 As Integer
        Private dd As Single
        ''' <summary>
        ''' The getter recomputes the length from P0 and P1 on every read and caches it in dd. The
        ''' setter ignores its value, so assigning distance changes nothing.
        ''' </summary>
        Public Property distance() As Single
            Get
                dd = get_distance_two_points(P0.X, P0.Y, P1.X, P1.Y)
                Return dd
            End Get
            Set(value As Single)
            End Set
        End Property

    End Structure
    ''' <summary>
    ''' Pairs a Revit Level with its copied ID, name and elevation.
    ''' </summary>
    Public Structure Level_Structure : Implements IComparable
        Public ID As Integer
        Public Name As String
        Public Elevation As Single
        Public Level As Level

        ''' <summary>
        ''' Orders by Elevation only, so sorting an array of levels puts the lowest first. Levels at
        ''' equal elevation compare as 0.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim other As Level_Structure = CType(obj, Level_Structure)
            Return Me.Elevation.CompareTo(other.Elevation)
        End Function

    End Structure

#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' One slab polygon with ncorner corners in x, y and z, plus thickness, soil contact, span
    ''' direction, material and level data.
    ''' </summary>
    Public Structure Slabs_Structure
        Public Hwd As Integer
        Public label As String
        Public ncorner As Integer  '08Sep2020
        ''' <summary>
        ''' Area reads these from index 1 to ncorner, so each needs at least ncorner + 1 slots.
        ''' Index 0 is not read there.
        ''' </summary>
        Public x() As Single
        Public y() As Single
        Public z() As Single
        Public thickness As Single
        Public type As Integer
        Public offset As Single
        Public soilContact As YesNo
        Public pressure() As Single
        Public OneTwoWay As OneWay
        Public stiffnessFactor As Single '25Dec23
        Public levelID As Integer
        Public objectType As String
        Public elevation As Single
        Public RevitElementID As Long
        Public Material As Material_Properties
        Public nProfile As Integer
        ''' <summary>
        ''' Holds nProfile closed outlines.
        ''' </summary>
        Public Profile() As ClosedLine_Structure
        Public xmark As Single
        Public ymark As Single
        Public CreatedRevitElement As AnalyticalPanel
        ''' <summary>
        ''' Copies the corners into a 1-based n-by-2 table and lets AreaPolygon compute the area,
        ''' with zero literals filling the output slots that are not needed. For example, with 4
        ''' corners xy is dimensioned (4, 2): rows 1 to 4 receive (x, y), while row 0 and column 0
        ''' stay 0.
        ''' </summary>
        Public Function Area() As Single
            Dim n As Integer = Me.ncorner
            Dim xy(n, 2) As Single
            Dim area_, xc, yc As Single
            For i = 1 To n
                xy(i, 1) = Me.x(i)
                xy(i, 2) = Me.y(i)
            Next
            AreaPolygon(n, xy, 0, area_, 0, xc, yc)
            Area = area_
        End Function

    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' One wall as a plan line from (x1, y1) to (x2, y2) with end elevations, height, thickness,
    ''' fixity and support data.
    ''' </summary>
    Public Structure Walls_Structure
        Public Hwd As Integer
        Public label As String
        Public x1 As Single
        Public y1 As Single
        Public z1 As Single
        Public x2 As Single
        Public y2 As Single
        Public z2 As Single
        Public thickness As Single
        Public EndFixity As EndFixity
        Public type As Integer
        Public Height As Single
        ''' <summary>
        ''' Stored as text, so code reading it must parse it rather than treat it as a number.
        ''' </summary>
        Public PartialFixity As String   '11Jan23 (Integer --> String)
        Public levelID As Integer
        Public objectType As String
        Public BelowAbove As sLocation
        Public Support As SuppType
        Public Material As Material_Properties  '05Feb22
        Public hasDoorWindow As Integer
        Public nDoorWindows As Integer  '26May22
        ''' <summary>
        ''' Openings hosted by this wall; nDoorWindows of them are in use.
        ''' </summary>
        Public DoorWindows() As Wall_DoorWindow_structure '04Jul2023
        Public nBoundadryCorner As Integer
        ''' <summary>
        ''' Holds nBoundadryCorner corner points.
        ''' </summary>
        Public BoundaryCorners() As PointF
        Public ProfilePoints() As XYZ_structure
        Public GroupNumber As Integer
        Public levelID_END As Integer
        Public RevitElementNo As Integer
        ''' <summary>
        ''' Passes only the plan coordinates to get_distance_two_points, so z1 and z2 do not enter
        ''' the result.
        ''' </summary>
        Public Function length() As Single
            length = get_distance_two_points(x1, y1, x2, y2)
        End Function

    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' A closed outline of ncorner points, with stored centroid, bounds, area and
    ''' relative-coordinate fields.
    ''' </summary>
    Public Structure ClosedLine_Structure
        Public ncorner As Integer
        Public x() As Single
        Public y() As Single
        Public xc As Single
        Public yc As Single
        Public xmin As Single
        Public xmax As Single
        Public ymin As Single
        Public ymax As Single
        Public Area As Single
        Public xrelative As Single()
        Public yrelative As Single()
        Public FootingShapeNumber As Integer
        ''' <summary>
        ''' The ByRef parameters xc and yc shadow the fields with the same names. The centroid
        ''' therefore goes back to the caller, and the structure's own xc and yc are not touched
        ''' here. Corners are copied 1-based, as in Slabs_Structure.Area.
        ''' </summary>
        Public Sub GetCentroid(ByRef xc As Single, ByRef yc As Single)
            Dim n As Integer = Me.ncorner
            Dim xy(n, 2) As Single
            For i = 1 To n
                xy(i, 1) = Me.x(i)
                xy(i, 2) = Me.y(i)
            Next
            ' Zeros fill the area slots, because only the centroid outputs are wanted.
            AreaPolygon(n, xy, 0, 0, 0, xc, yc)
            Return
        End Sub
        ''' <summary>
        ''' No parameter hides the fields here, so, unlike GetCentroid, this passes the structure's
        ''' own xc and yc fields in the centroid slots.
        ''' </summary>
        Public Function GetArea() As Single
            Dim n As Integer = Me.ncorner
            Dim xy(n, 2) As Single
            Dim area_ As Single
            For i = 1 To n
                xy(i, 1) = Me.x(i)
                xy(i, 2) = Me.y(i)
            Next
            AreaPolygon(n, xy, 0, area_, 0, xc, yc)
            Return area_
        End Function
        ''' <summary>
        ''' As in GetCentroid, the four ByRef parameters shadow the fields with the same names. The
        ''' bounds go only to the caller, and the xmin to ymax fields are left as they were.
        ''' </summary>
        Public Sub GetBoundary(ByRef xmin As Single, ByRef ymin As Single, ByRef xmax As Single, ByRef ymax As Single)
            Dim list As New List(Of Single)
            For i = 1 To Me.ncorner
                list.Add(Me.x(i))
            Next
            xmin = MinValue(list)
            xmax = MaxValue(list)

            ' One list is reused for both axes; clearing it keeps the x values out of the y
            ' extremes.
            list.Clear()
            For i = 1 To Me.ncorner
                list.Add(Me.y(i))
            Next
            ymin = MinValue(list)
            ymax = MaxValue(list)

            Return
        End Sub

    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Structure Model_Info
        '09Sep2020
        Public CompanyName As String
        Public ProjectName As String
        Public Location As String
        Public JobName As String
        Public ClientName As String
        Public Notes1 As String
        Public Notes2 As String
        Public Notes3 As String
        ''' <summary>
        ''' Assigns all eight text fields so that none is left as Nothing.
        ''' </summary>
        Public Sub InitializeValue()
            Me.CompanyName = ""
            Me.ProjectName = ""
            Me.Location = ""
            Me.JobName = ""
            Me.ClientName = ""
            Me.Notes1 = ""
            Me.Notes2 = ""
            Me.Notes3 = ""
        End Sub

    End Structure
    ''' <summary>
    ''' A class rather than a structure, so entries in Errorlist are references. Changing an item
    ''' taken from the list changes the stored entry.
    ''' </summary>
    Public Class ErrorList_Structure
        Private _elementtype As Enum_StructureType
        Private _elmentId As String
        Private _ErrorType As ErrorDescription
        Private _BranorioID As Integer

        Public Property elementtype() As Enum_StructureType
            Get
                Return _elementtype
            End Get
            Set(value As Enum_StructureType)
                _elementtype = value
            End Set
        End Property

        Public Property elmentId() As String
            Get
                Return _elmentId
            End Get
            Set(value As String)
                _elmentId = value
            End Set
        End Property

        Public Property ErrorType() As ErrorDescription
            Get
                Return _ErrorType
            End Get
            Set(value As ErrorDescription)
                _ErrorType = value
            End Set
        End Property

        Public Property BranorioID() As Integer
            Get
                Return _BranorioID
            End Get
            Set(value As Integer)
                _BranorioID = value
            End Set
        End Property

        Public Sub New()
            _elementtype = Enum_StructureType.Slab
            ' The Integer -1 is converted to the text "-1" because elmentId is a String.
            ' BranorioID keeps its default of 0.
            _elmentId = -1
            _ErrorType = ErrorDescription.NotImported_AnalyticalModelDoesNotExist
        End Sub
        ''' <summary>
        ''' BranorioID is optional and stays 0 when the caller omits it.
        ''' </summary>
        Public Sub New(elementtype As Enum_StructureType, elmentId As String, ErrorType As ErrorDescription, Optional BranorioID As Integer = 0)
            _elementtype = elementtype
            _elmentId = elmentId
            _ErrorType = ErrorType
            _BranorioID = BranorioID
        End Sub

    End Class
    ''' <summary>
    ''' Members take the values 0 to 4 in declaration order, matching the strings returned by
    ''' getErrorDescription.
    ''' </summary>
    Public Enum ErrorDescription As Short
        NotImported_AnalyticalModelDoesNotExist
        NotImported_MaterialIsNotConcrete
        NotImported_NotDefinedOnLevel
        NotImported_IrregularShape
        Imported_butMaterialIsNotConcrete

    End Enum
    ''' <summary>
    ''' Members take the values 0 to 7 in declaration order.
    ''' </summary>
    Public Enum Enum_StructureType As Short
        Slab
        Column
        Wall
        Beam
        Lineload
        Brace
        Pointload
        Areaload

    End Enum

#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' A polygonal load with ncorner corners in x, y and z. ncorner is Int16, so it cannot exceed
    ''' 32767.
    ''' </summary>
    Public Structure AreaLoad_Structure
        Public Hwd As Integer
        Public label As String
        Public ncorner As Int16
        Public x() As Single
        Public y() As Single
        Public z() As Single
        Public magnitute As Single
        Public levelID As Integer
        Public nature As LoadNature
        Public loadcase As Basic_Load_Cases

    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' One beam as a line from (x1, y1, z1) to (x2, y2, z2) with a width by depth section, end
    ''' fixity, offset and material.
    ''' </summary>
    Public Structure Beams_Structure '18Sep2020
        Public Hwd As Integer
        Public label As String
        Public x1 As Single
        Public y1 As Single
        Public z1 As Single
        Public x2 As Single
        Public y2 As Single
        Public z2 As Single
        Public width As Single
        Public depth As Single
        Public EndFixity As BeamEndFixity
        Public type As Integer
        Public offset As Single
        Public levelID As Integer
        Public objectType As String '05Jan2021
        Public elevation As Single
        Public Material As Material_Properties
    End Structure

    ''' <summary>
    ''' A column at plan point (x, y) with section values A, B and Angle. CurveArray holds NoCurves
    ''' outlines, and Entity keeps the Revit family instance.
    ''' </summary>
    Public Structure Cols_Structure '18Sep2020
        Public Hwd As Integer
        Public label As String
        Public x As Single
        Public y As Single
        Public Shape As Shape
        Public A As Single
        Public B As Single
        Public Angle As Single
        Public EndFixity As EndFixity
        Public type As Integer
        Public Height As Single
        Public PartialFixity As String
        Public levelID As Integer
        Public objectType As String '05Jan2021
        Public BelowAbove As sLocation
        Public Support As SuppType
        Public Material As Material_Properties  '05Feb22
        '6Jun23
        Public NoCurves As Integer
        Public CurveArray As ClosedLine_Structure()
        Public Entity As FamilyInstance
    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' An outline carrying slab properties (thickness, offset, soil contact, pressure, span
    ''' direction). ncorner is a Short.
    ''' </summary>
    Public Structure GeometryLineGroup_Structure '04Jan2021
        Public Hwd As Integer
        Public label As String
        Public ncorner As Short
        Public level As Integer
        Public levelID As Integer
        Public x() As Single
        Public y() As Single
        Public closed_line_groupNo As Integer
        Public fromRevit As Integer
        '30Apr2021
        Public thickness As Single
        Public type As Integer
        Public offset As Single
        Public soilContact As YesNo
        Public pressure() As Single
        Public OneTwoWay As OneWay
        Public temValue As Integer
        Public stiffnessFactor As Single '25Dec23
        Public xmark As Single
        Public ymark As Single
    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' An outline of ncorner points tied to a level and a closed-line group number; ncorner is a
    ''' Short.
    ''' </summary>
    Public Structure SlabGeometryLine_Structure '24Sep2020
        Public Hwd As Integer
        Public label As String
        Public ncorner As Short
        Public x() As Single
        Public y() As Single

        Public level As Integer '10Aug2022
        Public levelID As Integer
        Public closed_line_groupNo As Integer '30Apr2021
    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' A point load at (x, y, z) with magnitude, load case and nature.
    ''' </summary>
    Public Structure PointLoad_Structure '23Sep2020
        Public Hwd As Integer
        Public label As String
        Public x As Single
        Public y As Single
        Public z As Single
        Public magnitute As Single '22Aug2022
        Public loadcase As Basic_Load_Cases '17May2023
        Public levelID As Integer
        Public nature As LoadNature
    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' Like PointLoad_Structure, with the addition of a Moment_Direction axis.
    ''' </summary>
    Public Structure MomentLoad_Structure '01Sep2021
        Public Hwd As Integer
        Public label As String
        Public x As Single
        Public y As Single
        Public z As Single
        Public magnitute As Single
        Public loadcase As Basic_Load_Cases
        Public direction As Moment_Direction
        Public levelID As Integer
        Public nature As LoadNature
    End Structure
#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' A load along the line from (x1, y1, z1) to (x2, y2, z2) with one magnitude.
    ''' </summary>
    Public Structure LineLoad_Structure '15Dec2020
        Public Hwd As Integer
        Public label As String
        Public x1 As Single
        Public y1 As Single
        Public z1 As Single
        Public x2 As Single
        Public y2 As Single
        Public z2 As Single
        Public magnitute As Single
        Public loadcase As Basic_Load_Cases
        Public levelID As Integer
        Public nature As LoadNature
    End Structure
    ''' <summary>
    ''' Values 0 to 8 match the indices used by getLoadNatureString and getLoadnatureIndex. None (8)
    ''' is shown as "Not Set".
    ''' </summary>
    Public Enum LoadNature As Short
        Dead
        Live
        Wind
        Seismic
        Snow
        RoofLive
        Accidental
        Temperature
        None
    End Enum
    ''' <summary>
    ''' Lists the same nine categories in the same order as LoadNature, so a value converts between
    ''' the two enums by number.
    ''' </summary>
    Public Enum Loadcategory As Short
        Dead_Loads
        Live_Loads
        Wind_Loads
        Seismic_Loads
        Snow_Loads
        RoofLive_Loads
        Accidental_Loads
        Temperature_Loads
        None '10Aug2023

    End Enum

    ''' <summary>
    ''' LC1 has the value 0, so case LCn is stored as n - 1; for example, LC20 is 19.
    ''' </summary>
    Public Enum Basic_Load_Cases As Short
        LC1
        LC2
        LC3
        LC4
        LC5
        LC6
        LC7
        LC8
        LC9
        LC10
        LC11
        LC12
        LC13
        LC14
        LC15
        LC16
        LC17
        LC18
        LC19
        LC20
    End Enum

    Public Enum MaterialType As Short
        NotKnown
        Concrete
    End Enum
    ''' <summary>
    ''' Per-element material. Type tells concrete apart from unknown materials.
    ''' </summary>
    Public Structure Material_Properties '05Feb22
        Public Name As String
        Public Strength As Single
        Public Poisson As Single
        Public UnitWeight As Single
        Public ModulusElasticity As Single
        Public Type As MaterialType
    End Structure
    Public Structure SLABGEOMETRYLINEGROUP_Structure '06Feb21
        Public level As Integer
        Public elementList As String
        Public levelID As Integer
    End Structure

    Public Enum YesNo As Short
        No
        Yes
    End Enum
    Public Enum ExportImportType As Short
        SLAB4
        RCBuilding
    End Enum
    ''' <summary>
    ''' TwoWay is the zero member, so a newly created record defaults to two-way.
    ''' </summary>
    Public Enum OneWay As Short
        TwoWay
        OneWayX
        OneWayY
    End Enum
    Public Enum Shape As Short
        Rectangular
        Circular
        Complex
    End Enum
    ''' <summary>
    ''' The zero member FixTop_FixBottom is the default for a new wall or column record.
    ''' </summary>
    Public Enum EndFixity As Short
        FixTop_FixBottom
        FixTop_PinBottom
        PinTop_FixBottom
        PinTop_PinBottom
    End Enum
    Public Enum BeamEndFixity As Short
        Fix_Fix
        Fix_Pin
        Pin_Fix
        Pin_Pin
    End Enum
    Public Enum Moment_Direction As Short
        X
        Y
    End Enum
    ''' <summary>
    ''' Below (0) and notFooting (0) are the defaults for new wall and column records.
    ''' </summary>
    Public Enum sLocation As Short
        Below
        Above
    End Enum
    Public Enum SuppType As Short
        notFooting
        Footing
    End Enum
    Public Enum Door_Window As Short
        door
        window
    End Enum

    ''' <summary>
    ''' The values are set explicitly, so reordering the members would not change the stored
    ''' numbers.
    ''' </summary>
    Public Enum DesignCode As Short
        AS3600 = 0  'Australian 
        ACI318 = 1  'USA
        CSA_A23_3 = 2   'Canadian
        BS8110 = 3   'British

    End Enum

#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Structure XYZ_structure
        Public x As Single
        Public y As Single
        Public z As Single
        Public xr As Single
        Public yr As Single
        Public zr As Single
    End Structure

    ''' <summary>
    ''' A plan line with an attached integer list; temList holds nTem entries.
    ''' </summary>
    Public Structure Line_Structure
        Public x1 As Single
        Public y1 As Single
        Public x2 As Single
        Public y2 As Single

        Public nTem As Integer
        Public temList() As Integer

    End Structure

#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    ''' <summary>
    ''' Model-wide design and analysis settings grouped by topic (concrete, slab, beam, shear,
    ''' punching, soil, load cases, solver). Its array fields start unallocated.
    ''' </summary>
    Public Structure Material_structure
        'Concrete
        Public ConcreteFc As Single
        Public ConcreteE As Single
        Public ConcreteNi As Single
        Public ConcreteDensity As Single
        Public ConcreteGravity As Single

        'Slab
        Public WeatherExposure As Integer
        Public SlabSteelGrade As Single
        Public SlabBarD As Single
        Public SlabCoverAVG As Single
        Public SlabAstCompress As Integer
        Public SlabShrinkageStrain As Single
        Public SlabAstMinIncluded As Integer
        Public SlabAstMin As Integer
        Public SlabOneWayFactor As Integer

        'Beam

        Public BeamSteelGrade As Single
        Public BeamBarD As Single
        Public BeamAstCompress As Integer
        Public BeamCover As Integer
        Public BeamStiffFactorIndex As Integer
        Public BeamStiffFactor As Single
        Public BeamTorsionInclude As Integer
        Public BeamShrinkageStrain As Single
        Public BeamAstMin As Integer
        Public BeamIgross As Integer

        'Beam Min Ast Table also for slabs
        Public BasicAstTable As Integer
        Public BasicAstTableValues(,) As Single
        Public BasicAstBtm As Single
        Public BasicAstTop As Single

        'Beam Shear

        Public BeamShearSteel As Single
        Public BeamShearCover As Single
        Public BeamShearBar As Integer
        Public BeamShearEvenNoBars As Integer
        Public BeamShear08spacing As Integer

        'Punching Shear
        Public PunchingShearSteel As Single
        Public PunchingShearBar As Integer
        Public PunchingShearTopCover As Single
        Public PunchingShearBtmCover As Single
        Public PunchingShearIncludeMinMoment As Integer
        Public NPunchingShearBarSize As Integer

        'Soils
        Public SoilContact As Integer
        Public SoilStiffness As Single
        Public SoilGradient As Single
        Public SoilStiffType() As Single
        Public SoilStiffModelling As Integer
        Public SoilAutoExcludeTension As Integer

        'Load Cases
        Public LoadCombFactors(,) As Double
        Public LoadCombEnvelope() As Integer
        Public LoadCaseLabels() As String
        Public LoadCaseNature() As String 'Added 11Dec2023
        Public LoadCombLabels() As String
        Public LoadCaseSelfWeight As Integer
        Public LoadCombMs As Integer
        Public LoadCombMs1 As Integer

        'Solver Parameter
        Public IeffMethod As Integer
        Public ReactionsMethod As Integer
        Public Relaxation As Integer
        Public IeffUpperLimit As Single
        Public BandBeamsCompensation As Integer
        Public MxyInclude As Integer

        'Slab Stiffness Factor
        'Issue:#72
        Public SlabStiffFactors(,) As Single

        'Soil Parameter
        Public SoilLayers(,,) As Single 'ubound(2)<=1
        Public SoilLayers_Form4(,,) As Single
        Public Cobo3_Form4 As Integer
        Public nSoilLayers As Integer
        Public SoilSlope As Integer 'flag to indicate if soil thickness is variable
        Public SoilX1slp As Single 'User given coordinate of corner for thickness generation of slab
        Public SoilY1slp As Single
        Public SoilX2slp As Single
        Public SoilY2slp As Single
        Public SoilX3slp As Single
        Public SoilY3slp As Single
        Public SoilX1slp_F4 As Single 'User given coordinate of corner for thickness generation of slab
        Public SoilY1slp_F4 As Single
        Public SoilX2slp_F4 As Single
        Public SoilY2slp_F4 As Single
        Public SoilX3slp_F4 As Single
        Public SoilY3slp_F4 As Single
        Public SoilEqstiff1 As Single
        Public SoilEqstiff2 As Single
        Public SoilEqstiff3 As Single

        'Analysis Parameter
        Public ColumnsAsPiles As Integer 'New Column should act as piles
        Public nPiles As Integer
        Public Piles(,) As Single

        'Solver
        Public SmoothM As Integer

    End Structure
    Public Structure ModelMaterialTypes_Structure
        Public label As String
        Public E As Single
        Public PoissonRatio As Single
        Public Weight As Single
        Public Strength As Single
    End Structure

#Disable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
    Public Structure Polyline_Structure
        Public ncorner As Integer
        Public x() As Single
        Public y() As Single
    End Structure

    ''' <summary>
    ''' Maps a LoadNature number to its label: 0 gives "Dead", 5 gives "RoofLive" and 8 gives "Not
    ''' Set". Any number outside 0 to 8 matches no test and returns the initial empty text.
    ''' </summary>
    Public Function getLoadNatureString(ByVal i As Integer) As String
        Dim s As String = ""
        If i = 0 Then s = "Dead"
        If i = 1 Then s = "Live"
        If i = 2 Then s = "Wind"
        If i = 3 Then s = "Seismic"
        If i = 4 Then s = "Snow"
        If i = 5 Then s = "RoofLive"
        If i = 6 Then s = "Accidental"
        If i = 7 Then s = "Temperature"
        If i = 8 Then s = "Not Set"
        Return s
    End Function

    ''' <summary>
    ''' The inverse of getLoadNatureString: "Wind" gives 2, and any text that matches no label,
    ''' including empty text, gives 8. For each i from 0 to 8,
    ''' getLoadnatureIndex(getLoadNatureString(i)) returns i.
    ''' </summary>
    Public Function getLoadnatureIndex(ByVal str As String) As Integer
        Dim si As Integer = 8
        If str = "" Then si = 8
        If str = "Dead" Then si = 0
        If str = "Live" Then si = 1
        If str = "Wind" Then si = 2
        If str = "Seismic" Then si = 3
        If str = "Snow" Then si = 4
        If str = "RoofLive" Then si = 5
        If str = "Accidental" Then si = 6
        If str = "Temperature" Then si = 7
        If str = "Not Set" Then si = 8
        Return si
    End Function

    ''' <summary>
    ''' Returns the ErrorDescription member name for codes 0 to 4; for example, 3 gives
    ''' "NotImported_IrregularShape". Any other code returns the initial empty text.
    ''' </summary>
    Public Function getErrorDescription(ByVal i As Integer) As String
        Dim s As String = ""
        If i = 0 Then s = "NotImported_AnalyticalModelDoesNotExist"
        If i = 1 Then s = "NotImported_MaterialIsNotConcrete"
        If i = 2 Then s = "NotImported_NotDefinedOnLevel"
        If i = 3 Then s = "NotImported_IrregularShape"
        If i = 4 Then s = "Imported_butMaterialIsNotConcrete"
        Return s
    End Function

#Enable Warning BC42016 ' Implicit conversion from 'Long' To 'Integer'.
End Module
