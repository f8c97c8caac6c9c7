''' <summary>
''' Holds the shared settings and per-panel tables for a panel design program, and writes them out
''' as that program's project file. Set_up_PanelsPlus seeds the settings: it picks units through
''' get_units, sizes the grid with set_grid_size, fills the lift, propping and labelling values, and
''' ends by calling SetMetricDefaults or SetImperialDefaults. Those two set the design constants,
''' compute Fct from a formula index and fill the ferrule tables. file_save_PanelsPlus reads these
''' module fields together with WALLS, Grid and the UNITS_* values and writes one fixed sequence of
''' sections, converting wall geometry from metres as it goes. Every value lives in module-level
''' fields, so a save reflects whatever the last setup or edit left there. The save itself also
''' resets NPANEL and the elevation table before writing the sections that read them.
''' </summary>
Module Module_PanelsPlus

    ''' <summary>
    ''' Rows 1 to N_PANEL_DESIGN_FORM33 are used; the save writes each row's columns 0 to 60 as one
    ''' line of 61 comma-separated, left-trimmed values.
    ''' </summary>
    Public PANEL_DESIGN_FORM33(1500, 60) As String
    ''' <summary>
    ''' Written before the PANEL_DESIGN_FORM33 rows, so it must equal the number of filled rows.
    ''' </summary>
    Public N_PANEL_DESIGN_FORM33 As Integer = 0

    ''' <summary>
    ''' Written in the PANEL Elevation section; -1 is what gets written when nothing else sets it.
    ''' </summary>
    Public PANEL_DXF_LAYER As Integer = -1

    Public SAVE_ROTATION As Single = 0
    Public MeshLayerNo As Integer = 0
    Public Const NDIMENSION_MAX As Integer = 13000
    Public DIMENSIONS(NDIMENSION_MAX, 8) As String
    ''' <summary>
    ''' Only this count reaches the DIMENSION section of the saved file; no DIMENSIONS rows are
    ''' written after it.
    ''' </summary>
    Public NDIMENSION As Integer = 0
    Public LIFT_TYPE As Integer = 0

    Public FACELIFT_RIG_CONFIGURATION As Integer = 0

    Public CURRENT_RIG_CONFIGURATION As Integer
    ''' <summary>
    ''' Only n_LinesInPlanView is saved, under Plan View Lines; Set_up_PanelsPlus resets it to 0.
    ''' </summary>
    Public Lines_in_PlanView(2000, 4) As Single
    Public n_LinesInPlanView As Integer

    Public Face_Lift_Equal_Spacing As Single
    Public Face_Lift_Match_Centroid_Vertical As Single
    Public Face_Lift_Match_Centroid_Horizontal As Single

    Public ANGLE_V_OPTION As Integer = 1
    Public A3_LANDSCAPE_VIEW As Integer = 0
    Public PANEL_FEATURES(1500, 200, 5) As Single
    Public MESH_SIZE As Integer = 1


    Public BlockOut_200x50Dia_On As Integer
    Public N_BlockOut_200x50Dia As Integer
    ''' <summary>
    ''' Declared without a type, so this array holds Object elements, as do PANEL_RECESSES,
    ''' PANEL_CASTINGPLATE and Propping_in_Panel.
    ''' </summary>
    Public BlockOut_200x50Dia(1500, 200, 2)

    Public BlockOut_200x50DiaTop_On As Integer
    Public N_BlockOut_200x50DiaTop As Integer
    Public BlockOut_200x50DiaTop(1500, 200, 2)

    Public NELEVATIONS As Integer
    ''' <summary>
    ''' The save writes columns 1 to 20 of each used row; column 0 is never written.
    ''' </summary>
    Public ELEVATIONS(150, 20) As Single
    Public ELEVATIONS_LABEL(150) As String
    Public ELEVATIONS_RL(150) As Single

    Public Propping_Height_Ratio As Single
    Public Propping_Height_Ratio1 As Single
    Public Propping_Height_Ratio2 As Single
    Public Cable_Length_Ratio_01 As Single
    Public Cable_Length_Ratio_02 As Single
    Public Cable_Length_Ratio_03 As Single

    Public Face_Lift_Ini_Value_X_01 As Single
    Public Face_Lift_Ini_Value_X_02 As Single
    Public Face_Lift_Ini_Value_X_03 As Single

    Public ANCHOR_SIZE As Integer
    Public IUSERIT As Integer
    Public CP_Position_Type As Integer
    Public N_CASTINGPLATE_Type As Integer

    ''' <summary>
    ''' For recess i, (i,0,0) and (i,0,1) are written first, and rows 1 to 4 hold corner pairs in
    ''' columns 1 and 2.
    ''' </summary>
    Public PANEL_RECESSES(2500, 50, 2)
    Public NPANEL_RECESSES As Integer = 0

    Public NPANEL_CASTINGPLATE As Integer
    Public PANEL_CASTINGPLATE(2500, 50, 2)
    Public CASTINGPLATE_Type(1500) As String

    Public Face_Lift_Ini_Value_08 As Single
    Public Face_Lift_Ini_Value_09 As Single
    Public Face_Lift_Ini_Value_10 As Single

    Public Face_Lift_Ini_Value_01 As Single
    Public Face_Lift_Ini_Value_02 As Single
    Public Face_Lift_Ini_Value_03 As Single
    Public Face_Lift_Ini_Value_04 As Single
    Public Face_Lift_Ini_Value_05 As Single
    Public Face_Lift_Ini_Value_06 As Single
    Public Face_Lift_Ini_Value_07 As Single

    Public Propping_in_Panel(1500, 10, 5)
    Public EVEN_SPREAD_DOWELS As Integer
    Public Dowel_Number As Integer
    ''' <summary>
    ''' Only column 2 of rows 1 to 20 is cleared by Set_up_PanelsPlus and written under Report
    ''' Properties.
    ''' </summary>
    Public Report_labels(20, 2) As String
    ''' <summary>
    ''' Goes into the Proppings header line; the per-panel Proppings_Angle section writes a constant
    ''' 60 instead of this value.
    ''' </summary>
    Public Propping_Angle_to_Ground As Integer = 60
    Public Propping_Number As Integer = 2
    Public Propping_Position As Integer = 0

    ''' <summary>
    ''' Untyped, so it holds an Object. The defaults store 2 (metric) or 300 (imperial), and Fct
    ''' takes this value when the user-defined formula index is selected.
    ''' </summary>
    Public Fct_USER_DEFINED

    Public TOP_EDGE_DOWEL As Integer

    Public DXF_FONT_LIMIT As Integer

    Public SHOW_DIMENSION_LABEL As Integer
    Public DIMENSION_LABEL_UPPERCASE As Integer
    Public D_Label_Left As Integer
    Public D_Label_Right As Integer
    Public D_Label_Top As Integer
    Public D_Label_Btm As Integer

    Public MAX_BAR_SPACING_30 As Single


    Public Propping_Distance_to_Edge As Integer
    Public Total_Wind_Pressure As Single
    Public Propping_Default_Type As String
    Public Dowel_SIZE As Integer
    Public CONCRETE_COVER_30 As Single
    Public PANEL_StrongBacks(1500, 50, 9) As String
    ''' <summary>
    ''' Rows 1 to 6 are saved as four lines each; the default routines fill only column 3.
    ''' </summary>
    Public FERRULE_ICON(6, 3) As String
    Public FERRULE_ICON2_Default(6, 3) As String

    ''' <summary>
    ''' Column 1 holds a name and column 2 a string of semicolon-separated groups of three
    ''' comma-separated numbers; the default routines fill rows 1 to 6.
    ''' </summary>
    Public FERRULE_SYMBOL(200, 2) As String

    ''' <summary>
    ''' Kept as text: the numeric defaults are converted to strings on assignment and written to the
    ''' file as text.
    ''' </summary>
    Public Panel_Initial_Thickness As String
    Public Panel_Initial_Thickness_FORM10 As String

    Public PanelRecess_Initial_Thickness As String

    ''' <summary>
    ''' Holds 2.4 or 150 as text, matching the t/m^3 or lb/ft^3 label in UNITS_DENSITY.
    ''' </summary>
    Public Panel_Unit_Weight As String

    Public Dimension_Automation_01 As Integer
    Public Dimension_Automation_02 As Integer
    Public Dimension_Automation_03 As Integer
    Public Dimension_Automation_04 As Integer
    Public Dimension_Automation_05 As Integer
    Public Dimension_Automation_06 As Integer
    Public Dimension_Automation_07 As Integer
    Public Dimension_Automation_08 As Integer
    Public Dimension_Automation_09 As Integer
    Public Dimension_D1 As Integer
    Public Dimension_D2 As Integer
    Public Dimension_D3 As Integer
    Public Gap_frames As Integer

    ''' <summary>
    ''' These five limits are saved on one line in the order EdgeLimitMin, EdgeLimitMax,
    ''' SpacingLimitMin, SpacingLimitMax, then Blockout_Pnt_EdgeLimit, which differs from the order
    ''' declared here.
    ''' </summary>
    Public Blockout_Pnt_EdgeLimit As Integer
    Public Lifting_Pnt_EdgeLimitMin As Integer
    Public Lifting_Pnt_EdgeLimitMax As Integer
    Public Lifting_Pnt_SpacingLimitMin As Integer
    Public Lifting_Pnt_SpacingLimitMax As Integer

    Public REACTIONS As Integer

    Public SMOOTH_M As Boolean
    Public EIGEN As Boolean
    Public RELAX As Integer

    Public Edge_layer_temp As Integer
    Public Dimension_layer_temp As Integer

    Public FeatureLayer_NearFace_CAD2 As Integer
    Public FeatureLayer_FarFace_CAD2 As Integer
    Public DetailItems_layer2 As Integer
    Public Ast_bars_layer2 As Integer
    Public Dimension_layer2 As Integer
    Public Panel_layer_CAD2 As Integer
    Public RecessLayer_NF_CAD2 As Integer
    Public RecessLayer_FF_CAD2 As Integer

    Public CP_Layer_NF_CAD2 As Integer
    Public CP_Layer_FF_CAD2 As Integer

    Public CORNER_HIGHLIGHT As Integer
    Public PREVIOUS_MODE_SLAB_CORNER As Integer

    ''' <summary>
    ''' Set to NWALL during saving, so every per-panel section writes one block per wall.
    ''' </summary>
    Public NPANEL As Integer

    Public Reo_size As Integer
    ''' <summary>
    ''' Index into the coefficient lists in the default routines. The same index means different
    ''' things in each: 6 gives 0.4·√Fc in metric and 4.5·√Fc in imperial, and 11 is the user value
    ''' in metric but 7·√Fc in imperial.
    ''' </summary>
    Public ConcreteTensile_formula As Integer
    ''' <summary>
    ''' Derived from Fc_concrete and ConcreteTensile_formula by the default routines; the save
    ''' writes the index, not this value.
    ''' </summary>
    Public Fct As Single
    Public Suction_Factor As Single
    Public Fc_concrete As Single
    Public Dyn_Factor As Single
    Public Safty_Factor As Single

    Public GLOBAL_n_angle As Single
    ''' <summary>
    ''' GLOBAL_Bound_X0 and GLOBAL_Bound_Y0 form the middle two values of the origin line in the
    ''' PANEL Elevation section.
    ''' </summary>
    Public GLOBAL_Bound_X0 As Single
    Public GLOBAL_Bound_Y0 As Single
    Public DeltaX_DXF As Single
    Public DeltaY_DXF As Single


    ''' <summary>
    ''' The same ratios 0.58, 0.26 and 0.54 also seed Face_Lift_Ini_Value_X_01 to 03 in
    ''' Set_up_PanelsPlus; the two sets are saved in different sections.
    ''' </summary>
    Public LiftPnt_Ini_Value_TwoPnts_01 As Single
    Public LiftPnt_Ini_Value_FourPnts_01 As Single
    Public LiftPnt_Ini_Value_FourPnts_02 As Single
    Public LiftPnt_Ini_Value_FourPnts_03 As Single

    Public MouseOver_Panel As Integer

    ''' <summary>
    ''' Saved in this order under Auto Labeling; the setup defaults are 1, "P", an empty string and
    ''' "1".
    ''' </summary>
    Public Auto_Panel_Labelling01 As Integer
    Public Auto_Panel_Labelling_str02 As String
    Public Auto_Panel_Labelling_str03 As String
    Public Auto_Panel_Labelling_str04 As String

    Public NSymbol As Integer
    ''' <summary>
    ''' When nonzero, SetImperialDefaults keeps the design values already held and only recomputes
    ''' Fct and refills the ferrule tables.
    ''' </summary>
    Public Unit_Loaded As Integer

    ''' <summary>
    ''' Metric defaults: millimetres, MPa for strength, t/m^3 for density. Unlike SetImperialDefaults, it always
    ''' overwrites the values.
    ''' </summary>
    Sub SetMetricDefaults()

        ' Re-sets the flags that get_units cleared; UNITS_4a keeps the 1 that get_units gave it.
        UNITS_1a = 1
        UNITS_2a = 1
        UNITS_3a = 1

        UNITS_5a = 1

        ' Metric values: a 150 mm panel, a 20 mm recess and 2.4 t/m^3 concrete, stored as text.
        Panel_Initial_Thickness = 150
        PanelRecess_Initial_Thickness = 20
        Panel_Unit_Weight = 2.4

        ' Fc_concrete is in MPa, so with formula 6 below Fct = 0.4 × √25 = 2.0.
        Fc_concrete = 25
        Fct_USER_DEFINED = 2
        ' Set to 6 here and again below; the Fct selection sees 6 either way.
        ConcreteTensile_formula = 6
        MAX_BAR_SPACING_30 = 3
        CONCRETE_COVER_30 = 20
        Total_Wind_Pressure = 0.7
        Propping_Distance_to_Edge = 600
        Dyn_Factor = 1.2
        Safty_Factor = 1.0
        Suction_Factor = 1.5

        Reo_size = 1
        ConcreteTensile_formula = 6

        Lifting_Pnt_EdgeLimitMin = 300
        Lifting_Pnt_EdgeLimitMax = 1500
        Lifting_Pnt_SpacingLimitMax = 4000
        Lifting_Pnt_SpacingLimitMin = 500
        Blockout_Pnt_EdgeLimit = 300

        ' Millimetre thresholds. Values 01 to 03 share one saved line; 04 to 09 each go in their
        ' own later section.
        Dimension_Automation_01 = 2500
        Dimension_Automation_02 = 2000
        Dimension_Automation_03 = 1400
        Dimension_Automation_04 = 0
        Dimension_Automation_05 = 1

        Dimension_Automation_06 = 1
        Dimension_Automation_07 = 1
        Dimension_Automation_08 = 1

        ' Saved in this order on the Auto Dimension-2 line.
        Dimension_D1 = 1500
        Dimension_D2 = 1000
        Dimension_D3 = 500

        Gap_frames = 500

        ' At most one line matches. Indices 0 to 10 scale √Fc by 0.1 to 0.7, index 11 takes
        ' Fct_USER_DEFINED, and any other index leaves Fct at its previous value.
        If ConcreteTensile_formula = 0 Then Fct = 0.1 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 1 Then Fct = 0.15 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 2 Then Fct = 0.2 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 3 Then Fct = 0.25 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 4 Then Fct = 0.3 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 5 Then Fct = 0.35 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 6 Then Fct = 0.4 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 7 Then Fct = 0.45 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 8 Then Fct = 0.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 9 Then Fct = 0.6 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 10 Then Fct = 0.7 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 11 Then Fct = Fct_USER_DEFINED


        ' Six fixed rows, each holding a name and a spec string; the imperial routine writes the
        ' same names with smaller numbers.
        FERRULE_SYMBOL(1, 1) = "Default Brace Ferrule 1"
        FERRULE_SYMBOL(1, 2) = "2, 50, 0"

        FERRULE_SYMBOL(2, 1) = "Default Brace Ferrule 2"
        FERRULE_SYMBOL(2, 2) = "1, 50, 0"

        FERRULE_SYMBOL(3, 1) = "Default Ferrule 1"
        FERRULE_SYMBOL(3, 2) = "8, 200, 0; 7, 200, 0; 6, 170, 0; 5, 170, 0; 2, 40, 0"

        FERRULE_SYMBOL(4, 1) = "Default Ferrule 2"
        FERRULE_SYMBOL(4, 2) = "8, 200, 0; 7, 200, 0; 6, 170, 0; 5, 170, 0; 1, 40, 0"

        FERRULE_SYMBOL(5, 1) = "Default Ferrule 3"
        FERRULE_SYMBOL(5, 2) = "8, 150, 0; 7, 150, 0; 2, 40, 0"

        FERRULE_SYMBOL(6, 1) = "Default Ferrule 4"
        FERRULE_SYMBOL(6, 2) = "8, 150, 0; 7, 150, 0; 1, 40, 0"

        ' Column 3 of FERRULE_ICON is the only column of that table that these routines fill.
        For iferrule = 1 To 6
            FERRULE_ICON(iferrule, 3) = FERRULE_SYMBOL(iferrule, 2)
        Next iferrule

    End Sub
    ''' <summary>
    ''' Imperial counterpart of SetMetricDefaults, using inches, psi and lb/ft^3. The flags, Fct and
    ''' the ferrule tables are set on every call. The design defaults inside the Unit_Loaded check
    ''' are set only when Unit_Loaded is 0, so values already loaded survive a later call.
    ''' </summary>
    Sub SetImperialDefaults()

        UNITS_1b = 1
        UNITS_2b = 1
        ' UNITS_3b is set to 0 here, whereas the metric routine sets UNITS_3a to 1.
        UNITS_3b = 0
        UNITS_5b = 1

        ' When this block is skipped, the Fct below is computed from whatever Fc_concrete and
        ' ConcreteTensile_formula already hold.
        If Unit_Loaded = 0 Then

            Panel_Initial_Thickness = 6
            PanelRecess_Initial_Thickness = 1
            Panel_Unit_Weight = 150

            ' Fc_concrete is in psi, so √Fc is about 63.25, which is why the coefficients below
            ' are larger than the metric ones.
            Fc_concrete = 4000
            Fct_USER_DEFINED = 300
            ' Replaced by 6 a few lines below, so 6 is the index that reaches the Fct selection on
            ' this path.
            ConcreteTensile_formula = 1
            MAX_BAR_SPACING_30 = 3
            CONCRETE_COVER_30 = 1.5
            Total_Wind_Pressure = 15
            Propping_Distance_to_Edge = 24
            Dyn_Factor = 1.2
            Safty_Factor = 1.0
            Suction_Factor = 1.5

            Reo_size = 1
            ConcreteTensile_formula = 6

            Lifting_Pnt_EdgeLimitMin = 12
            Lifting_Pnt_EdgeLimitMax = 60
            Lifting_Pnt_SpacingLimitMax = 160
            Lifting_Pnt_SpacingLimitMin = 20
            Blockout_Pnt_EdgeLimit = 12

            ' Inch counterparts of the metric thresholds: 100, 80 and 54 against 2500, 2000 and
            ' 1400 mm.
            Dimension_Automation_01 = 100
            Dimension_Automation_02 = 80
            Dimension_Automation_03 = 54
            Dimension_Automation_04 = 0
            Dimension_Automation_05 = 1

            Dimension_Automation_06 = 1
            Dimension_Automation_07 = 1
            Dimension_Automation_08 = 1

            Dimension_D1 = 40
            Dimension_D2 = 20
            Dimension_D3 = 10

            Gap_frames = 20

        End If

        ' Imperial coefficients apply to psi. With formula 6 and Fc 4000: 4.5 × 63.25 ≈ 284.6. The
        ' user value is index 14 here, not 11 as in SetMetricDefaults.
        If ConcreteTensile_formula = 0 Then Fct = 1.5 * System.Math.Sqrt(Fc_concrete)
        ' Indices 0 to 13 scale √Fc from 1.5 to 8 in steps of 0.5. For example, index 1 with Fc
        ' 4000 gives 2 × 63.25 ≈ 126.5. Any index above 14 leaves Fct unchanged.
        If ConcreteTensile_formula = 1 Then Fct = 2 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 2 Then Fct = 2.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 3 Then Fct = 3 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 4 Then Fct = 3.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 5 Then Fct = 4 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 6 Then Fct = 4.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 7 Then Fct = 5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 8 Then Fct = 5.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 9 Then Fct = 6 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 10 Then Fct = 6.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 11 Then Fct = 7 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 12 Then Fct = 7.5 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 13 Then Fct = 8 * System.Math.Sqrt(Fc_concrete)
        If ConcreteTensile_formula = 14 Then Fct = Fct_USER_DEFINED


        ' These rows are overwritten on every call, even when Unit_Loaded is nonzero.
        FERRULE_SYMBOL(1, 1) = "Default Brace Ferrule 1"
        FERRULE_SYMBOL(1, 2) = "2, 2, 0"

        FERRULE_SYMBOL(2, 1) = "Default Brace Ferrule 2"
        FERRULE_SYMBOL(2, 2) = "1, 2, 0"

        FERRULE_SYMBOL(3, 1) = "Default Ferrule 1"
        FERRULE_SYMBOL(3, 2) = "8, 10, 0; 7, 10, 0; 6, 10, 0; 5, 8, 0; 2, 2, 0"

        FERRULE_SYMBOL(4, 1) = "Default Ferrule 2"
        FERRULE_SYMBOL(4, 2) = "8, 10, 0; 7, 10, 0; 6, 10, 0; 5, 8, 0; 1, 2, 0"

        FERRULE_SYMBOL(5, 1) = "Default Ferrule 3"
        FERRULE_SYMBOL(5, 2) = "8, 8, 0; 7, 8, 0; 2, 2, 0"

        FERRULE_SYMBOL(6, 1) = "Default Ferrule 4"
        FERRULE_SYMBOL(6, 2) = "8, 8, 0; 7, 8, 0; 1, 2, 0"

        ' Same copy into FERRULE_ICON column 3 as in SetMetricDefaults.
        For iferrule = 1 To 6
            FERRULE_ICON(iferrule, 3) = FERRULE_SYMBOL(iferrule, 2)
        Next iferrule

On Error GoTo 0


    End Sub


    ''' <summary>
    ''' UNITS 1 is metric and UNITS 2 is imperial. Any other value leaves every unit setting
    ''' unchanged. All unit flags are cleared except 4 and 5, and SetMetricDefaults/SetImperialDefaults set them again later.
    ''' </summary>
    Public Sub get_units()


        ' Both branches set the same factors (section 1, deflection 1000, stress 1) and differ
        ' only in the unit labels.
        If UNITS = 1 Then

            UNITS_SECT_FACTOR = 1
            UNITS_DEFLECTION_FACTOR = 1000

            ' set_grid_size tests UNITS_LENGTH for "m" or "ft", so the "mm" and "in" set here send
            ' it to its larger grid values.
            UNITS_LENGTH = "mm"
            UNITS_SECTION = "mm"

            UNITS_DEFLECTION = "mm"
            UNITS_FORCE = "kN"
            UNITS_MASS = "t"
            UNITS_M_BEAM = "kNm"
            UNITS_M_SLAB = "kNm/m"
            UNITS_LINE_LOAD = "kN/m"
            UNITS_FLOOR_PRESSURE = "kPa"
            UNITS_STRESS = "kPa"
            UNITS_DENSITY = "t/m^3"
            UNITS_SELF_WEIGHT = "kN/m^3"


            ' The flag settings are the same in both branches; the default routines raise flags 1
            ' and 2, plus 3 for metric, afterwards.
            UNITS_1a = 0
            UNITS_2a = 0
            UNITS_3a = 0
            UNITS_4a = 1
            UNITS_5a = 1

            UNITS_1b = 0
            UNITS_2b = 0
            UNITS_3b = 0
            UNITS_4b = 1
            UNITS_5b = 1


            UNITS_STRESS_FACTOR = 1

        ElseIf UNITS = 2 Then

            UNITS_SECT_FACTOR = 1
            UNITS_DEFLECTION_FACTOR = 1000

            ' The save writes UNITS_LENGTH through UNITS_DENSITY in this order, then the flags,
            ' then UNITS_SELF_WEIGHT.
            UNITS_LENGTH = "in"
            UNITS_SECTION = "in"

            UNITS_DEFLECTION = "in"
            UNITS_FORCE = "lb"
            UNITS_MASS = "lb"
            UNITS_M_BEAM = "in-lb"
            UNITS_M_SLAB = "in-lb/ft"
            UNITS_LINE_LOAD = "lb/in"
            UNITS_FLOOR_PRESSURE = "psf"
            UNITS_STRESS = "psi"
            UNITS_DENSITY = "lb/ft^3"
            UNITS_SELF_WEIGHT = "lb/ft^3"

            UNITS_1a = 0
            UNITS_2a = 0
            UNITS_3a = 0
            UNITS_4a = 1
            UNITS_5a = 1

            UNITS_1b = 0
            UNITS_2b = 0
            UNITS_3b = 0
            UNITS_4b = 1
            UNITS_5b = 1

            UNITS_STRESS_FACTOR = 1

        End If

    End Sub

    ''' <summary>
    ''' Seeds every setting the save reads. Order matters here. get_units must run before
    ''' set_grid_size, which reads UNITS_LENGTH. The default routine runs last so its values replace
    ''' those set earlier, such as Propping_Distance_to_Edge and Total_Wind_Pressure.
    ''' </summary>
    Public Sub Set_up_PanelsPlus()


        ' UNITS is fixed at 2, so get_units picks the imperial labels and FRACTION becomes 1;
        ' FRACTION is written to the file only under imperial units.
        UNITS = 2
        Call get_units()
        If UNITS = 2 Then FRACTION = 1

        Call set_grid_size()

        ' Written as the second line of Lifting Point Parameter: first the two-point value, then
        ' the three four-point values.
        LiftPnt_Ini_Value_TwoPnts_01 = 0.58
        LiftPnt_Ini_Value_FourPnts_01 = 0.26
        LiftPnt_Ini_Value_FourPnts_02 = 0.54
        LiftPnt_Ini_Value_FourPnts_03 = 0


        Auto_Panel_Labelling01 = 1
        Auto_Panel_Labelling_str02 = "P"
        Auto_Panel_Labelling_str03 = ""
        Auto_Panel_Labelling_str04 = "1"

        ' Zero origin and DXF offsets, written unchanged in the PANEL Elevation and DeltaX_DXF
        ' sections.
        GLOBAL_Bound_X0 = 0
        GLOBAL_Bound_Y0 = 0
        DeltaX_DXF = 0
        DeltaY_DXF = 0


        ' These unit-based values are the ones that remain when SetImperialDefaults skips its defaults because
        ' Unit_Loaded is not 0.
        If UNITS = 1 Then
            Total_Wind_Pressure = 0.7
        End If
        If UNITS = 2 Then
            Total_Wind_Pressure = 15
        End If

        ' Recess, casting-plate and plan-line counts are cleared, so a save right after setup
        ' writes only their zero counts.
        NPANEL_RECESSES = 0

        Face_Lift_Equal_Spacing = 0
        Face_Lift_Match_Centroid_Vertical = 0
        Face_Lift_Match_Centroid_Horizontal = 0

        NPANEL_RECESSES = 0

        Face_Lift_Ini_Value_X_01 = 0.58
        Face_Lift_Ini_Value_X_02 = 0.26
        Face_Lift_Ini_Value_X_03 = 0.54

        Cable_Length_Ratio_01 = 0.5
        Cable_Length_Ratio_02 = 1
        Cable_Length_Ratio_03 = 0.7

        ' Written first in the Proppings header line, followed by the angle, edge distance,
        ' Propping_Number and Propping_Position.
        Propping_Height_Ratio = 0.67
        Propping_Angle_to_Ground = 60
        If UNITS = 1 Then
            Propping_Distance_to_Edge = 600
        ElseIf UNITS = 2 Then
            Propping_Distance_to_Edge = 24
        End If

        Propping_Height_Ratio1 = 0.42
        Propping_Height_Ratio2 = 0.82

        NPANEL_CASTINGPLATE = 0
        N_CASTINGPLATE_Type = 0

        DXF_FONT_LIMIT = 2
        ANCHOR_SIZE = 0

        ' Values 01 to 07 share one line under Lifting Point Parameter 2; 08 to 10 go to the 3X2
        ' lifter section.
        Face_Lift_Ini_Value_01 = 0.71
        Face_Lift_Ini_Value_02 = 0.42
        Face_Lift_Ini_Value_03 = 0.82
        Face_Lift_Ini_Value_04 = 0.23
        Face_Lift_Ini_Value_05 = 0.45
        Face_Lift_Ini_Value_06 = 0.67
        Face_Lift_Ini_Value_07 = 0.89

        Face_Lift_Ini_Value_08 = 0.45
        Face_Lift_Ini_Value_09 = 0.67
        Face_Lift_Ini_Value_10 = 0.89

        Propping_Default_Type = ""
        ' Clears only column 2 of rows 1 to 20, which is the column the save writes under Report
        ' Properties.
        For i = 1 To 20
            Report_labels(i, 2) = ""
        Next

        Dimension_Automation_09 = 0

        EVEN_SPREAD_DOWELS = 0
        Dowel_Number = 1

        n_LinesInPlanView = 0


        ' Picks the defaults from the units just set; any UNITS value other than 1 takes the
        ' imperial routine.
        If UNITS = 1 Then
            Call SetMetricDefaults()
        Else
            Call SetImperialDefaults()
        End If

    End Sub
    ''' <summary>
    ''' Writes the whole project file the panel design program reads. Sections follow in a fixed
    ''' order, each opened by a title line and closed by a "#" line, and several start with a count
    ''' that sets how many records follow. Keep the order and the line count of every record as
    ''' written. WALLS must hold metres; the wall corners and openings are written in the output
    ''' unit and WALLS is left as it was.
    ''' </summary>
    Public Sub file_save_PanelsPlus(FileName As String, ByRef ierr As Integer)

        Dim i As Integer
        Dim j As Integer

        ' ierr is cleared on entry. Exceptions from creating or writing the file pass to the
        ' caller, and the Using block still closes the writer.
        ierr = 0

        Using outfile As New System.IO.StreamWriter(FileName)


            ' Header block: program tag, date, time and path, then three empty lines. Every later
            ' section follows the same pattern of a title line, its values and a closing "#".
            outfile.WriteLine("PANELS")
            outfile.WriteLine(Format(Now(), "dd/MM/yyyy"))
            outfile.WriteLine(Now.TimeOfDay)
            outfile.WriteLine(FileName)
            outfile.WriteLine()
            outfile.WriteLine()
            outfile.WriteLine()
            outfile.WriteLine("#")

            outfile.WriteLine("UNITS")
            outfile.WriteLine(UNITS)

            ' FRACTION appears only under imperial units, so the UNITS section is one line longer
            ' when UNITS is 2. A reader has to branch on the value written just before it.
            If UNITS = 2 Then
                outfile.WriteLine(FRACTION)
            End If

            outfile.WriteLine(UNITS_SECT_FACTOR)
            outfile.WriteLine(UNITS_DEFLECTION_FACTOR)
            outfile.WriteLine(UNITS_LENGTH)
            outfile.WriteLine(UNITS_SECTION)
            outfile.WriteLine(UNITS_DEFLECTION)
            outfile.WriteLine(UNITS_FORCE)
            outfile.WriteLine(UNITS_MASS)
            outfile.WriteLine(UNITS_M_BEAM)
            outfile.WriteLine(UNITS_M_SLAB)
            outfile.WriteLine(UNITS_LINE_LOAD)
            outfile.WriteLine(UNITS_FLOOR_PRESSURE)
            outfile.WriteLine(UNITS_STRESS)
            outfile.WriteLine(UNITS_DENSITY)

            ' Ten flag lines, 1a to 5a then 1b to 5b. UNITS_SELF_WEIGHT follows the flags rather
            ' than the other labels, and UNITS_STRESS_FACTOR comes last.
            outfile.WriteLine(UNITS_1a)
            outfile.WriteLine(UNITS_2a)
            outfile.WriteLine(UNITS_3a)
            outfile.WriteLine(UNITS_4a)
            outfile.WriteLine(UNITS_5a)

            outfile.WriteLine(UNITS_1b)
            outfile.WriteLine(UNITS_2b)
            outfile.WriteLine(UNITS_3b)
            outfile.WriteLine(UNITS_4b)
            outfile.WriteLine(UNITS_5b)

            outfile.WriteLine(UNITS_SELF_WEIGHT)

            outfile.WriteLine(UNITS_STRESS_FACTOR)

            outfile.WriteLine("#")

            outfile.WriteLine("GRID DATA")
            ' Eight comma-separated values; set_grid_size fills 1 to 3 and zeroes 4 to 8.
            outfile.WriteLine(Grid(1).ToString & "," & Grid(2) & "," & Grid(3) & "," & Grid(4) & "," & Grid(5) & "," & Grid(6) & "," & Grid(7) & "," & Grid(8))


            outfile.WriteLine("#")
            outfile.WriteLine("REPORT TITLES")
            ' Six empty lines take the place of the report titles.
            For i = 1 To 6
                outfile.WriteLine("")
            Next
            outfile.WriteLine("#")


            ' The wall count follows the title. Each wall then writes its index, corner count,
            ' thickness, label, a constant 1 and its corner lines.
            outfile.WriteLine("PANELS")
            outfile.WriteLine(NWALL.ToString)

            ' This is an X offset. It lays the walls side by side along X with a
            ' 50 mm gap. For walls 3 m and 4 m long, wall 1 starts at 0, wall 2 at 3050 and wall 3
            ' at 7100.
            Dim DeltaX_WALLS As Single
            DeltaX_WALLS = 0

            Dim N_BoundCorner As Integer
            Dim N_PointProfile As Integer

            ' Walls and openings are written only for UNITS 1 or 2. For any other value, the wall
            ' count is followed directly by the DETAIL ITEMS title.
            If UNITS = 1 Then
                For i = 1 To NWALL
                    outfile.WriteLine(i.ToString)
                    N_BoundCorner = WALLS(i).nBoundadryCorner
                    outfile.WriteLine(N_BoundCorner.ToString)
                    ' Thickness goes from metres to millimetres, so 0.2 m is written as 200.
                    outfile.WriteLine((WALLS(i).thickness * 1000).ToString)
                    outfile.WriteLine(WALLS(i).label)  'We should saveit became the UID of the RevitPanel
                    outfile.WriteLine(1)
                    For j = 1 To N_BoundCorner
                        ' Corners are written in millimetres; WALLS keeps its metres.
                        outfile.WriteLine((WALLS(i).BoundaryCorners(j).X * 1000 + DeltaX_WALLS).ToString & "," & WALLS(i).BoundaryCorners(j).Y * 1000)
                    Next j

                    ' The openings loop below repeats this same accumulation, so each opening is
                    ' shifted by its own wall's offset.
                    DeltaX_WALLS = DeltaX_WALLS + WALLS(i).length * 1000 + 50
                Next i


                outfile.WriteLine("#")
                outfile.WriteLine("PANEL VOIDS")

                Dim n_opening As Integer
                n_opening = 0

                ' This first pass only counts openings whose iflag is not 2, because the count
                ' line must precede the records. The writing pass uses the same test so the two
                ' agree.
                For i = 1 To NWALL
                    For j = 1 To WALLS(i).nDoorWindows
                        If WALLS(i).DoorWindows(j).iflag <> 2 Then
                            n_opening = n_opening + 1
                        End If
                    Next j
                Next i

                outfile.WriteLine(n_opening.ToString)

                ' Both the running number and the X offset restart at 0, so the second pass
                ' reproduces the offsets of the wall loop.
                n_opening = 0
                DeltaX_WALLS = 0

                For i = 1 To NWALL
                    For j = 1 To WALLS(i).nDoorWindows

                        ' The opening is scaled on a copy, so WALLS keeps its metres.
                        Dim opening As Wall_DoorWindow_structure = WALLS(i).DoorWindows(j)
                        opening.x0 = opening.x0 * 1000
                        opening.y0 = opening.y0 * 1000
                        opening.width = opening.width * 1000
                        opening.height = opening.height * 1000

                        If opening.iflag <> 2 Then

                            n_opening = n_opening + 1
                            ' Each opening record is its running number, its wall index,
                            ' nPointProfile, then four corner lines.
                            outfile.WriteLine(n_opening.ToString)

                            outfile.WriteLine(i.ToString)

                            N_PointProfile = opening.nPointProfile
                            outfile.WriteLine(N_PointProfile.ToString)
                            ' Corners go bottom-left, bottom-right, top-right, top-left. For
                            ' example, x0 = 0.5 m and width 0.9 m in a wall offset by 3050 gives X
                            ' values of 3550 and 4450.
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS) & "," & opening.y0)
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS + opening.width).ToString &
                                                "," & opening.y0 _
                                                )
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS + opening.width).ToString &
                                                "," & (opening.y0 + opening.height).ToString _
                                                )
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS) &
                                                "," & (opening.y0 + opening.height).ToString _
                                                )
                        End If
                    Next j
                    DeltaX_WALLS = DeltaX_WALLS + WALLS(i).length * 1000 + 50
                Next i
                outfile.WriteLine("#")

            End If

            If UNITS = 2 Then
                Dim m As Single
                ' m converts millimetres to inches, so each metre value is multiplied by 1000/25.4
                ' ≈ 39.37; a 3 m wall becomes about 118.11 in.
                m = 1 / 25.4
                For i = 1 To NWALL
                    outfile.WriteLine(i.ToString)
                    N_BoundCorner = WALLS(i).nBoundadryCorner
                    outfile.WriteLine(N_BoundCorner.ToString)
                    outfile.WriteLine((WALLS(i).thickness * 1000 * m).ToString)
                    ' Unlike the metric branch, this branch prefixes the label with "P".
                    outfile.WriteLine("P" & WALLS(i).label)  'We should saveit became the UID of the RevitPanel
                    outfile.WriteLine(1)
                    For j = 1 To N_BoundCorner
                        outfile.WriteLine((WALLS(i).BoundaryCorners(j).X * (1000 * m) + DeltaX_WALLS).ToString & "," & WALLS(i).BoundaryCorners(j).Y * (1000 * m))
                    Next j

                    ' Same offset rule as the metric branch, in inches; the 50 mm gap becomes
                    ' 50/25.4 ≈ 1.97 in.
                    DeltaX_WALLS = DeltaX_WALLS + WALLS(i).length * 1000 * m + 50 * m
                Next i


                outfile.WriteLine("#")
                outfile.WriteLine("PANEL VOIDS")

                Dim n_opening As Integer
                n_opening = 0

                ' The counting and writing passes mirror the metric branch, with lengths in
                ' inches.
                For i = 1 To NWALL
                    For j = 1 To WALLS(i).nDoorWindows
                        If WALLS(i).DoorWindows(j).iflag <> 2 Then
                            n_opening = n_opening + 1
                        End If
                    Next j
                Next i

                outfile.WriteLine(n_opening.ToString)

                n_opening = 0
                DeltaX_WALLS = 0

                For i = 1 To NWALL
                    For j = 1 To WALLS(i).nDoorWindows

                        Dim opening As Wall_DoorWindow_structure = WALLS(i).DoorWindows(j)
                        opening.x0 = opening.x0 * (1000 * m)
                        opening.y0 = opening.y0 * (1000 * m)
                        opening.width = opening.width * (1000 * m)
                        opening.height = opening.height * (1000 * m)

                        If opening.iflag <> 2 Then
                            n_opening = n_opening + 1
                            outfile.WriteLine(n_opening.ToString)

                            outfile.WriteLine(i.ToString)
                            N_PointProfile = opening.nPointProfile
                            outfile.WriteLine(N_PointProfile.ToString)
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS) & "," & opening.y0)
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS + opening.width).ToString &
                                                "," & opening.y0 _
                                                )
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS + opening.width).ToString &
                                                "," & (opening.y0 + opening.height).ToString _
                                                )
                            outfile.WriteLine((opening.x0 + DeltaX_WALLS) &
                                                "," & (opening.y0 + opening.height).ToString _
                                                )
                        End If
                    Next j
                    DeltaX_WALLS = DeltaX_WALLS + WALLS(i).length * 1000 * m + 50 * m
                Next i
                outfile.WriteLine("#")
            End If

            ' The save changes module state here. NPANEL becomes the wall count and the elevation
            ' table drops to one elevation with a zero origin, and the later sections read these
            ' values.
            NPANEL = NWALL
            NELEVATIONS = 1
            ELEVATIONS(1, 1) = 0
            ELEVATIONS(1, 2) = 0
            ELEVATIONS(1, 3) = 0
            ELEVATIONS_LABEL(1) = "Elevation 1"

            ELEVATIONS_RL(1) = 0
            Dim ii As Integer

            ii = 0
            outfile.WriteLine("DETAIL ITEMS")
            ' Each panel writes its index, then nine item names each followed by a count of 0,
            ' giving 19 lines per panel.
            For i = 1 To NPANEL
                outfile.WriteLine(i)
                outfile.WriteLine("M20BraceFarFaceFerrule")
                outfile.WriteLine(ii)
                outfile.WriteLine("M20BraceNearFaceFerrule")
                outfile.WriteLine(ii)
                outfile.WriteLine("M20FarFaceFerrule")
                outfile.WriteLine(ii)
                outfile.WriteLine("M20NearFaceFerrule")
                outfile.WriteLine(ii)
                outfile.WriteLine("M16FarFaceFerrule")
                outfile.WriteLine(ii)
                outfile.WriteLine("M16NearFaceFerrule")
                outfile.WriteLine(ii)
                outfile.WriteLine("BlockOut_200x50Dia")
                outfile.WriteLine(ii)
                outfile.WriteLine("Ramset_10TedgeLiftAnchor")
                outfile.WriteLine(ii)  'there is no lifting anchor
                outfile.WriteLine("PANEL_FEATURES")
                outfile.WriteLine(ii)
            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("DIMENSION")
            outfile.WriteLine(NDIMENSION)

            outfile.WriteLine("#")
            outfile.WriteLine("Lifting Point Parameter")

            ' Edge and spacing limits are in the current length unit: millimetres in SetMetricDefaults, inches
            ' in SetImperialDefaults.
            outfile.WriteLine(Lifting_Pnt_EdgeLimitMin & "," & Lifting_Pnt_EdgeLimitMax & "," & Lifting_Pnt_SpacingLimitMin & "," & Lifting_Pnt_SpacingLimitMax & "," & Blockout_Pnt_EdgeLimit)

            ' Two-point ratio, then the three four-point ratios.
            outfile.WriteLine(LiftPnt_Ini_Value_TwoPnts_01 & "," & LiftPnt_Ini_Value_FourPnts_01 & "," & LiftPnt_Ini_Value_FourPnts_02 & "," & LiftPnt_Ini_Value_FourPnts_03)

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Dimension")

            outfile.WriteLine(Dimension_Automation_01 & "," & Dimension_Automation_02 & "," & Dimension_Automation_03)
            outfile.WriteLine("#")
            outfile.WriteLine("Auto Labeling")
            outfile.WriteLine(Auto_Panel_Labelling01)
            outfile.WriteLine(Auto_Panel_Labelling_str02)
            outfile.WriteLine(Auto_Panel_Labelling_str03)
            outfile.WriteLine(Auto_Panel_Labelling_str04)

            outfile.WriteLine("#")
            outfile.WriteLine("Panel Parameters")
            ' Thickness, recess thickness and unit weight are the text strings set by the
            ' defaults, in the current units.
            outfile.WriteLine(Panel_Initial_Thickness)
            outfile.WriteLine(PanelRecess_Initial_Thickness)
            outfile.WriteLine(Panel_Unit_Weight)  'Unit Concrete Weight
            outfile.WriteLine(Fc_concrete)  'Fc
            outfile.WriteLine(Dyn_Factor & "," & Safty_Factor)  'Dynanmic and Saftr Factor

            outfile.WriteLine(Suction_Factor)  'Suction Factor
            outfile.WriteLine(Reo_size)     'Ast
            ' The formula index is written here, not the computed Fct.
            outfile.WriteLine(ConcreteTensile_formula)     'Fct
            outfile.WriteLine(MeshLayerNo)
            outfile.WriteLine("#")

            outfile.WriteLine("PANEL Recesses")

            ' The recess count appears here, again in PANEL Recesses Location and again in PANEL
            ' Recesses-Again; all three take it from NPANEL_RECESSES.
            outfile.WriteLine(NPANEL_RECESSES)

            Dim thk_temp As Single

            For i = 1 To NPANEL_RECESSES
                outfile.WriteLine(i)
                ' Each recess writes its index, (i,0,0), the thickness from (i,0,1) converted to
                ' Single, then four corner lines taken from rows 1 to 4.
                outfile.WriteLine(PANEL_RECESSES(i, 0, 0))
                thk_temp = PANEL_RECESSES(i, 0, 1)
                outfile.WriteLine(thk_temp)
                For j = 1 To 4
                    outfile.WriteLine(PANEL_RECESSES(i, j, 1) & "," & PANEL_RECESSES(i, j, 2))
                Next j
            Next i
            outfile.WriteLine("#")
            outfile.WriteLine("PANEL DESIGN Parameter-Form33")

            outfile.WriteLine(N_PANEL_DESIGN_FORM33)
            Dim str_line As String

            ' Each row joins columns 0 to 60 with commas; the j = 60 test leaves off the trailing
            ' comma, giving 61 values and 60 commas.
            For i = 1 To N_PANEL_DESIGN_FORM33

                str_line = ""

                For j = 0 To 60

                    If j < 60 Then
                        str_line = str_line & LTrim((PANEL_DESIGN_FORM33(i, j))) & ","
                    End If

                    If j = 60 Then
                        str_line = str_line & LTrim((PANEL_DESIGN_FORM33(i, j)))
                    End If
                Next j

                outfile.WriteLine(str_line)

            Next i
            outfile.WriteLine("#")
            outfile.WriteLine("PANEL Elevation")

            outfile.WriteLine(NELEVATIONS)
            ' Origin line: 0, GLOBAL_Bound_X0, GLOBAL_Bound_Y0, 0.
            outfile.WriteLine(0 & "," & GLOBAL_Bound_X0 & "," & GLOBAL_Bound_Y0 & "," & 0)
            outfile.WriteLine(SAVE_ROTATION)
            outfile.WriteLine(PANEL_DXF_LAYER)
            ' NELEVATIONS is 1 after the reset above, so one elevation is written: its index, its
            ' label and a line of 20 values.
            For i = 1 To NELEVATIONS
                outfile.WriteLine(i)
                outfile.WriteLine(ELEVATIONS_LABEL(i))
                str_line = ""
                For j = 1 To 20
                    If j < 20 Then
                        ' Str puts a leading space before non-negative numbers, so 0 is written as
                        ' " 0".
                        str_line = str_line & Str(ELEVATIONS(i, j)) & ","
                    End If
                    If j = 20 Then
                        str_line = str_line & Str(ELEVATIONS(i, j))
                    End If
                Next j
                outfile.WriteLine(str_line)
            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("DeltaX_DXF  DeltaY_DXF")

            outfile.WriteLine(DeltaX_DXF & "," & DeltaY_DXF)

            outfile.WriteLine("#")
            outfile.WriteLine("Lifting Point Parameter 2")
            outfile.WriteLine(LIFT_TYPE & "," & FACELIFT_RIG_CONFIGURATION)

            ' The three X ratios are followed by Face_Lift_Equal_Spacing as a fourth value.
            outfile.WriteLine(Face_Lift_Ini_Value_X_01 & "," & Face_Lift_Ini_Value_X_02 & "," & Face_Lift_Ini_Value_X_03 & "," & Face_Lift_Equal_Spacing)
            outfile.WriteLine(Face_Lift_Ini_Value_01 & "," & Face_Lift_Ini_Value_02 & "," & _
                              Face_Lift_Ini_Value_03 & "," & Face_Lift_Ini_Value_04 & "," & Face_Lift_Ini_Value_05 & "," & _
                              Face_Lift_Ini_Value_06 & "," & Face_Lift_Ini_Value_07)

            outfile.WriteLine("#")
            outfile.WriteLine("Cable Length Ratio")
            outfile.WriteLine(Cable_Length_Ratio_01 & "," & Cable_Length_Ratio_02 & "," & Cable_Length_Ratio_03)

            outfile.WriteLine("#")
            outfile.WriteLine("Panel Ast Box")

            Dim N_bar As Integer

            ' Each panel writes its index and a bar count of 0.
            For i = 1 To NPANEL
                outfile.WriteLine(i)
                N_bar = 0
                outfile.WriteLine(N_bar)
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("A3_LANDSCAPE_VIEW")
            outfile.WriteLine(A3_LANDSCAPE_VIEW)

            outfile.WriteLine("#")
            outfile.WriteLine("Proppings")
            ' Header values in this order: height ratio, angle, edge distance, number, position.
            outfile.WriteLine(Propping_Height_Ratio.ToString & "," & Propping_Angle_to_Ground.ToString & "," & Propping_Distance_to_Edge.ToString & "," & Propping_Number.ToString & "," & Propping_Position)

            Dim Propping_Type As Integer

            ' Then one "0,0" line per panel.
            For i = 1 To NPANEL
                N_bar = 0
                Propping_Type = 0
                outfile.WriteLine(N_bar & "," & Propping_Type)
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Ferrule Dimension")
            outfile.WriteLine(Dimension_Automation_04)

            outfile.WriteLine("#")
            outfile.WriteLine("ANGLE_V_OPTION")
            outfile.WriteLine(ANGLE_V_OPTION)

            outfile.WriteLine("#")
            outfile.WriteLine("Plan View Lines")
            outfile.WriteLine(n_LinesInPlanView)

            outfile.WriteLine("#")
            outfile.WriteLine("PANEL_FEATURES LOCATION")

            ' One "index,0" line per panel.
            For i = 1 To NPANEL
                N_bar = 0
                outfile.WriteLine(i.ToString & "," & N_bar)
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("PANEL Recesses Location")

            outfile.WriteLine(NPANEL_RECESSES)

            ' One 0 per recess after the count.
            For i = 1 To NPANEL_RECESSES
                outfile.WriteLine(0)
            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("Total_Wind_Pressure")
            ' Wind pressure followed by a constant 0; the default pressure is 15 in imperial and
            ' 0.7 in metric.
            outfile.WriteLine(Total_Wind_Pressure & "," & 0)

            outfile.WriteLine("#")
            outfile.WriteLine("Proppings_Angle")
            ' Writes 60 for every panel, whatever Propping_Angle_to_Ground holds.
            For i = 1 To NPANEL
                outfile.WriteLine(60)
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("Lifting Point Parameter 3")
            outfile.WriteLine(Face_Lift_Match_Centroid_Vertical)

            outfile.WriteLine("#")
            outfile.WriteLine("Lifting Point Parameter 4")
            outfile.WriteLine(Face_Lift_Match_Centroid_Horizontal)

            outfile.WriteLine("#")
            outfile.WriteLine("DETAIL ITEMS- Lifter offset")

            ' Each panel writes its index, the anchor name and a count of 0.
            For i = 1 To NPANEL
                outfile.WriteLine(i)
                outfile.WriteLine("Ramset_10TedgeLiftAnchor")
                N_bar = 0
                outfile.WriteLine(N_bar)

            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("MESH_SIZE")
            outfile.WriteLine(MESH_SIZE)

            outfile.WriteLine("#")
            outfile.WriteLine("Ferrule Icon")

            ' FERRULE_ICON has only its third column set in SetMetricDefaults/SetImperialDefaults. Columns 1 and 2 are written
            ' as they stand.
            For i = 1 To 6
                outfile.WriteLine(i)
                outfile.WriteLine(FERRULE_ICON(i, 1))
                outfile.WriteLine(FERRULE_ICON(i, 2))
                outfile.WriteLine(FERRULE_ICON(i, 3))
            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Dimension-2")
            outfile.WriteLine(Dimension_D1 & "," & Dimension_D2 & "," & Dimension_D3)

            outfile.WriteLine("#")
            outfile.WriteLine("DETAIL ITEMS- Dimension Labelling")

            ' Each panel writes its index, the item name and a count of 0.
            For i = 1 To NPANEL
                outfile.WriteLine(i)
                outfile.WriteLine("BlockOut_200x50DiaTop")
                N_bar = 0
                outfile.WriteLine(N_bar)

            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Groove Dimension")
            outfile.WriteLine(Dimension_Automation_05)

            outfile.WriteLine("#")
            outfile.WriteLine("RLs")

            ' One RL line per elevation; after the reset above this is the single value 0.
            For i = 1 To NELEVATIONS
                outfile.WriteLine(ELEVATIONS_RL(i))
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("PANEL Recesses-Again")
            ' Only the count is written; no recess records follow in this section.
            outfile.WriteLine(NPANEL_RECESSES)


            outfile.WriteLine("#")
            outfile.WriteLine("Propping Parameter-Additonal")
            outfile.WriteLine(Propping_Height_Ratio1.ToString & "," & Propping_Height_Ratio2)

            outfile.WriteLine("#")
            outfile.WriteLine("PANEL Casting Plate")
            ' Both this count and the plate label count below are 0 after Set_up_PanelsPlus.
            outfile.WriteLine(NPANEL_CASTINGPLATE)

            outfile.WriteLine("#")
            outfile.WriteLine("Cast-in Plate Label")
            outfile.WriteLine(N_CASTINGPLATE_Type)

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Recess Dimension")
            outfile.WriteLine(Dimension_Automation_06)

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Cast-in Dimension")
            outfile.WriteLine(Dimension_Automation_07)

            outfile.WriteLine("#")
            outfile.WriteLine("DXF_FONT_LIMIT")
            outfile.WriteLine(DXF_FONT_LIMIT)

            outfile.WriteLine("#")
            outfile.WriteLine("Anchor Size")
            outfile.WriteLine(ANCHOR_SIZE)

            outfile.WriteLine("#")
            outfile.WriteLine("Auto Grout Tube Dimension")
            outfile.WriteLine(Dimension_Automation_08)

            outfile.WriteLine("#")
            outfile.WriteLine("3X2 lifter intial value")
            ' Values 08 to 10 on one line; the setup defaults are 0.45, 0.67 and 0.89.
            outfile.WriteLine(Face_Lift_Ini_Value_08.ToString & "," & Face_Lift_Ini_Value_09.ToString & "," & Face_Lift_Ini_Value_10)

            outfile.WriteLine("#")
            outfile.WriteLine("Grout Tube")

            ' One 0 per panel, with no panel index.
            For i = 1 To NPANEL
                N_bar = 0
                outfile.WriteLine(N_bar)
            Next i

            outfile.WriteLine("#")
            outfile.WriteLine("DETAIL ITEMS- Prop offset")

            ' Each panel writes its index, "Propping" and 0.
            For i = 1 To NPANEL
                outfile.WriteLine(i)
                outfile.WriteLine("Propping")
                N_bar = 0
                outfile.WriteLine(N_bar)

            Next i


            outfile.WriteLine("#")
            outfile.WriteLine("Propping Type")
            ' The default type string, empty after setup, is followed by a "1" for each panel.
            outfile.WriteLine(Propping_Default_Type)
            For iPROPPING = 1 To NPANEL
                outfile.WriteLine("1")
            Next iPROPPING

            outfile.WriteLine("#")
            outfile.WriteLine("Report Properties")

            ' Twenty lines taken from column 2 of Report_labels.
            For i = 1 To 20
                outfile.WriteLine(Report_labels(i, 2))
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("Auto C.G. Dimension")
            outfile.WriteLine(Dimension_Automation_09)

            outfile.WriteLine("#")
            outfile.WriteLine("Dowel default number")
            outfile.WriteLine(Dowel_Number)

            outfile.WriteLine("#")
            outfile.WriteLine("Evenly Spread Dowels")
            outfile.WriteLine(EVEN_SPREAD_DOWELS)

            outfile.WriteLine("#")
            outfile.WriteLine("CONCRETE_COVER_30")
            outfile.WriteLine(CONCRETE_COVER_30)


            outfile.WriteLine("#")
            outfile.WriteLine("StrongBack")
            ' N_bar still holds 0, its starting value and the value set in the loops above, so
            ' each panel gets a 0.
            For i = 1 To NPANEL
                outfile.WriteLine(N_bar)
            Next

            outfile.WriteLine("#")
            outfile.WriteLine("Dowel Size")
            outfile.WriteLine(Dowel_SIZE)

            ' This final "#" closes the Dowel Size section and ends the file.
            outfile.WriteLine("#")

        End Using

    End Sub
    ''' <summary>
    ''' Fills the eight Grid values written under GRID DATA, choosing them by UNITS and
    ''' UNITS_LENGTH, so get_units must run first. Grid(4) to Grid(8) are zeroed on every call.
    ''' </summary>
    Public Sub set_grid_size()

        If UNITS = 1 Then
            If UNITS_LENGTH = "m" Then

                Grid(1) = 30
                Grid(2) = 1
                Grid(3) = 1

            Else

                Grid(1) = 30000
                Grid(2) = 1000
                Grid(3) = 1000

            End If
        Else
            ' Every UNITS value other than 1 comes here, not only 2.
            If UNITS_LENGTH = "ft" Then
                Grid(1) = 100
                Grid(2) = 10
                Grid(3) = 10
            Else
                Grid(1) = 1000
                Grid(2) = 100
                Grid(3) = 100
            End If
        End If
        Grid(4) = 0
        Grid(5) = 0
        Grid(6) = 0
        Grid(7) = 0
        Grid(8) = 0

    End Sub
End Module
