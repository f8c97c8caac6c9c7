' Stand-in for part of the Revit API (enumerations), written for this project; not Revit's code. Where the
' add-in depends on Revit's numbers (categories, StorageType, LoadCaseCategory) they are Revit's.
Namespace Autodesk.Revit.DB

    Public Enum BuiltInCategory
        INVALID = -1
        OST_Walls = -2000011
        OST_Floors = -2000032
        OST_Levels = -2000240
        OST_Materials = -2000700
        OST_StructuralFraming = -2001320
        OST_StructuralColumns = -2001330
        OST_PointLoads = -2005201
        OST_LineLoads = -2005202
        OST_AreaLoads = -2005203
        OST_LoadCases = -2005210
        OST_AnalyticalMember = -2009662
        OST_AnalyticalPanel = -2009664
        OST_AnalyticalOpening = -2009665
    End Enum

    ''' <summary>
    ''' BuiltInParameter members after INVALID number 0, 1, 2 and so on here. In Revit, built-in
    ''' parameter values are distinct negative numbers, so these values cannot be compared with or
    ''' stored as Revit's.
    ''' </summary>
    Public Enum BuiltInParameter
        INVALID = -1
        FAMILY_TOP_LEVEL_PARAM
        FLOOR_HEIGHTABOVELEVEL_PARAM
        WALL_USER_HEIGHT_PARAM
        WALL_BASE_OFFSET
        PHY_MATERIAL_PARAM_YOUNG_MOD1
        PHY_MATERIAL_PARAM_YOUNG_MOD2
        PHY_MATERIAL_PARAM_YOUNG_MOD3
        PHY_MATERIAL_PARAM_POISSON_MOD1
        PHY_MATERIAL_PARAM_POISSON_MOD2
        PHY_MATERIAL_PARAM_POISSON_MOD3
        PHY_MATERIAL_PARAM_MINIMUM_YIELD_STRESS
    End Enum

    Public Enum StorageType
        None = 0
        [Integer] = 1
        [Double] = 2
        [String] = 3
        ElementId = 4
    End Enum

    Public Enum WallKind
        Unknown = -1
        Basic = 0
        Curtain = 1
        Stacked = 2
    End Enum

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    Public Enum UnitSystem
        Imperial = 0
        Metric = 1
    End Enum

End Namespace

Namespace Autodesk.Revit.DB.[Structure]

    Public Enum StructuralType
        NonStructural = 0
        Beam = 1
        Brace = 2
        Column = 3
        Footing = 4
    End Enum

    Public Enum StructuralInstanceUsage
        Undefined = 0
        Column
        Girder
    End Enum

    Public Enum AnalyticalStructuralRole
        StructuralRoleUnset = 0
        StructuralRoleBeam
        StructuralRoleColumn
        StructuralRolePanel
    End Enum

    Public Enum LoadCaseCategory
        Dead = 0
        Live = 1
        Wind = 2
        Snow = 3
        RoofLive = 4
        Accidental = 5
        Temperature = 6
        Seismic = 7
    End Enum

    Public Enum LoadCombinationType
        Combination = 0
        Envelope = 1
    End Enum

    Public Enum LoadCombinationState
        Serviceability = 0
        Ultimate = 1
    End Enum

End Namespace
